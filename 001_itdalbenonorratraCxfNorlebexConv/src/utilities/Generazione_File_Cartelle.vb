' Helpers for the program's file system work: opening a file for output, creating folders
' (including a date-named one that gets a numeric suffix instead of reusing an existing folder),
' counting files whose extension starts with a given text, copying a folder, and grouping files by
' the first four characters of their name. Each helper logs failures to logger and then returns
' Nothing or False. For functions that return Integer, that Nothing arrives as 0.
Imports System.IO

Namespace utilities
Public Class Generazione_File_Cartelle

    'Generazione file/cartella

    Public Function CreafilePerScrivere(ByVal pathLogC As String) As Integer
        'apre file in output
        Dim FILE As Integer

        ' FreeFile returns the next unused VB file number. Output mode creates the file or
        ' truncates an existing one. The caller writes to the returned number and must close it
        ' with FileClose. On failure the result is 0, which FreeFile never hands out.
        FILE = FreeFile()
        Try
            FileOpen(FILE, pathLogC, OpenMode.Output)
            Return FILE
        Catch ex As Exception
            logger.Error("Errore nella creazione file " + pathLogC + " (funzione CreafilePerScrivere): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            FILE = Nothing
        End Try

    End Function

    Public Function creaCartellaOutputData(ByVal pathOut As String) As String
        Dim outputFolder As String
        Dim dirInfo As DirectoryInfo
        ' DateString is the current system date as text, so the folder name depends on the
        ' machine's clock.
        Dim data As String = DateString
        Dim counter As Integer = 0


        outputFolder = pathOut + "\" + data

        Try
            ' If pathOut\<date> exists, the counter rises until it finds a free name. For example,
            ' with <date> and <date>_1 both present, the loop stops at <date>_2, and that folder
            ' is created.
            If Directory.Exists(outputFolder) Then
                'appendo incremento a cartella data esistente
                Do
                    counter = counter + 1
                    outputFolder = pathOut + "\" + data + "_" + CStr(counter)
                Loop While Directory.Exists(outputFolder)

            End If

            dirInfo = Directory.CreateDirectory(outputFolder)

            Return outputFolder


        Catch ex As Exception
            logger.Error("Errore nella creazione cartella " + pathOut + " (funzione creaCartellaOutputData): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            data = Nothing
            outputFolder = Nothing
            counter = 0
            dirInfo = Nothing
        End Try


    End Function

    Public Function CreaCartella(ByVal Path As String) As String
        Dim dirInfo As DirectoryInfo
        Try
            ' CreateDirectory also creates any missing parent folders and does not fail if the
            ' folder already exists. The returned FullName is the absolute path.
            dirInfo = Directory.CreateDirectory(Path)
            Return dirInfo.FullName
        Catch ex As Exception
            logger.Error("Errore nella creazione cartella " + Path + " (funzione creaCartella): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            dirInfo = Nothing
        End Try
    End Function

    'Gestione file/cartelle

    Public Function contafileDentroVarieSottocartelle(ByVal pathInput As String, ByVal formatoFile As String) As Integer
        ' The DirectoryInfo and GetDirectories calls sit outside the Try. A missing pathInput
        ' therefore throws to the caller rather than being logged. Only the immediate subfolders
        ' are searched, so files in pathInput itself and in deeper levels are not counted.
        Dim dirInfo As New DirectoryInfo(pathInput)
        Dim tot As Integer = 0
        Dim dirArr() As DirectoryInfo = dirInfo.GetDirectories

        Try
            For Each subdir In dirArr
                Dim fis = subdir.GetFiles("*." + formatoFile)
                ' The pattern "*." + formatoFile + "*" matches any extension that begins with
                ' formatoFile. For example, "dat" counts both .dat and .data files. A caught error
                ' returns 0, the same result as finding no files.
                tot = tot + subdir.GetFiles("*." + formatoFile + "*").Length
                fis = Nothing
            Next
            Return tot
        Catch ex As Exception
            logger.Error("Errore nel conteggio file " + pathInput + " (funzione contafileDentroVarieSottocartelle): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            dirInfo = Nothing
            tot = Nothing
            dirArr = Nothing
        End Try


    End Function

    Public Function contafileDentroUnaCartella(ByVal pathInput As String, ByVal formatoFile As String) As Integer

        Dim dirInfo As New DirectoryInfo(pathInput)
        Dim tot As Integer = 0

        Try
            ' Counts only the files directly inside pathInput, using the same prefix-matching
            ' extension pattern.
            tot = dirInfo.GetFiles("*." + formatoFile + "*").Length
            Return tot
        Catch ex As Exception
            logger.Error("Errore nel conteggio file " + pathInput + " (funzione contafileDentroUnaCartella): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            dirInfo = Nothing
            tot = Nothing
        End Try


    End Function

    Public Function CopiaCartella(ByVal pathCartelladacopiare As String, ByVal pathnuovo As String) As Boolean

        Try
            ' The True argument overwrites files that already exist in pathnuovo. The call returns
            ' False on any failure.
            My.Computer.FileSystem.CopyDirectory(pathCartelladacopiare, pathnuovo, True)
            Return True
        Catch ex As Exception
            logger.Error("Errore nella copia catella " + pathCartelladacopiare + " (funzione CopiaCartella): " + ex.Message + "; " + ex.StackTrace)
            Return False
        End Try

    End Function

    Public Function RaggruppaFile(ByVal pathInput As String, ByVal formatoFile As String) As IEnumerable
        Dim dirInfo As New DirectoryInfo(pathInput)
        Dim fis() As FileInfo


        Try
            fis = dirInfo.GetFiles("*." + formatoFile + "*")
            ' Groups the matching files by the first four characters of their name. For example,
            ' ABCD_1.dat, ABCD_2.dat and EFGH.dat give group ABCD with two files and group EFGH
            ' with one. The query runs only when the caller enumerates it, so a name shorter than
            ' four characters throws in Substring at that point, outside this Try. The array is
            ' bound when the query is built, so clearing fis afterwards leaves the result intact.
            Dim query = From file In fis _
            Group By cod = file.Name.Substring(0, 4) _
            Into fileGroup = Group _
            Select New With {cod, fileGroup}

            Return query
        Catch ex As Exception
            logger.Error("Errore nel raggruppamento file " + pathInput + " (funzione RaggruppaFile): " + ex.Message + "; " + ex.StackTrace)
            Return Nothing
        Finally
            dirInfo = Nothing
            fis = Nothing
        End Try

    End Function
End Class
End Namespace
