' Wraps file-system chores: opening a numbered output file for PrintLine, creating folders,
' copying folders, counting files by extension and grouping files by name prefix. The date-named
' output folder never reuses an existing one. The methods are independent and share no state. Each
' catches its own exceptions inside the Try, logs them with logger.Error and returns Nothing,
' which becomes 0 for Integer results.
Imports System.IO
Imports System.Security.AccessControl
Imports System
Imports log4net
Imports System.Linq
Imports Microsoft.VisualBasic

Namespace utilities
Public Class Generazione_File_Cartelle

    Public Function CreafilePerScrivere(ByVal pathLogC As String) As Integer
        ' FreeFile reserves an unused file number, and OpenMode.Output creates the file or empties
        ' an existing one. Clearing swLogC in Finally does not alter the number already returned.
        Dim swLogC As Integer = FreeFile()
        Try
            FileOpen(swLogC, pathLogC, OpenMode.Output)

            Return swLogC

        Catch ex As Exception
            logger.Error("Errore nella creazione file " & pathLogC & " (funzione CreafilePerScrivere): " & ex.Message & "; " & ex.StackTrace)
            Return Nothing
        Finally
            swLogC = Nothing
        End Try
    End Function

    Public Function creaCartellaOutputData(ByVal pathOut As String) As String
        Dim data As String = DateString
        ' DateString gives the current system date as text. If that folder exists, suffixes _1, _2
        ' and so on are tried until one is free. With both the date folder and its _1 variant
        ' present, the _2 folder is created and returned.
        Dim pathOutput As String = pathOut & "\" & data
        Dim numero As Integer = 0
        Dim di As System.IO.DirectoryInfo

        Try
            If System.IO.Directory.Exists(pathOutput) = True Then
                Do
                    numero = numero + 1
                    pathOutput = pathOut & "\" & data & "_" & numero
                Loop While System.IO.Directory.Exists(pathOutput) = True
            End If
            di = System.IO.Directory.CreateDirectory(pathOutput)
            Return pathOutput
        Catch ex As Exception
            logger.Error("Errore nella creazione cartella " & pathOut & " (funzione creaCartellaOutputData): " & ex.Message & "; " & ex.StackTrace)
            Return Nothing
        Finally
            data = Nothing
            pathOutput = Nothing
            numero = Nothing
            di = Nothing
        End Try
    End Function


    Public Function CreaCartella(ByVal Path As String) As String
        Dim di As System.IO.DirectoryInfo

        Try
            ' CreateDirectory also builds missing parent folders and does not fail when the folder
            ' already exists. FullName is absolute even if Path was relative.
            di = System.IO.Directory.CreateDirectory(Path)
            Return di.FullName
        Catch ex As Exception
            logger.Error("Errore nella creazione cartella " & Path & " (funzione creaCartella): " & ex.Message & "; " & ex.StackTrace)
            Return Nothing
        Finally
            di = Nothing
        End Try
    End Function

    Public Function contafileDentroVarieSottocartelle(ByVal pathInput As String, ByVal formatoFile As String) As Integer
        ' Counts files only inside the direct subfolders of pathInput, not in pathInput itself or
        ' at deeper levels. The DirectoryInfo and GetDirectories calls run before Try, so a
        ' missing folder throws to the caller instead of returning 0.
        Dim di As New DirectoryInfo(pathInput)
        Dim dirArr As DirectoryInfo() = di.GetDirectories()
        Dim num As Integer = 0
        Try
            For Each di In dirArr
                Dim files As FileInfo() = di.GetFiles("*." & formatoFile)
                ' The pattern ends in a wildcard, so it also matches longer extensions that begin
                ' with formatoFile. For example, cxf matches both .cxf and .cxf_old.
                num = num + di.GetFiles("*." & formatoFile & "*").Length
                files = Nothing
            Next
            Return num
        Catch ex As Exception
            logger.Error("Errore nel conteggio file " & pathInput & " (funzione contafileDentroVarieSottocartelle): " & ex.Message & "; " & ex.StackTrace)
            Return Nothing
        Finally
            di = Nothing
            num = Nothing
            dirArr = Nothing
        End Try
    End Function

    Public Function contafileDentroUnaCartella(ByVal pathInput As String, ByVal formatoFile As String) As Integer
        Dim di As New DirectoryInfo(pathInput)
        Dim num As Integer = 0
        Try
            ' This uses the same extension-prefix pattern, limited to files directly in pathInput.
            ' A failure returns 0, the same as an empty folder.
            num = di.GetFiles("*." & formatoFile & "*").Length
            Return num
        Catch ex As Exception
            logger.Error("Errore nel conteggio file " & pathInput & " (funzione contafileDentroUnaCartella): " & ex.Message & "; " & ex.StackTrace)
            Return Nothing
        Finally
            di = Nothing
            num = Nothing
        End Try
    End Function
    ''' <summary>
    ''' copia una cartella in un'altra sovrascrivendola
    ''' </summary>
    Public Function CopiaCartella(ByVal pathCartelladacopiare As String, ByVal pathnuovo As String) As Boolean
        Try
            ' Passing True overwrites same-named files in an existing target and keeps the other
            ' files already there.
            My.Computer.FileSystem.CopyDirectory(pathCartelladacopiare, pathnuovo, True)
            Return True
        Catch ex As Exception
            logger.Error("Errore nella copia catella " & pathCartelladacopiare & " (funzione CopiaCartella): " & ex.Message & "; " & ex.StackTrace)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The query is deferred. The grouping, and the exception Substring throws for a name shorter
    ''' than four characters, happen only when the caller enumerates the result, outside this Try.
    ''' Elements are anonymous objects with cod and fileGroup, which callers read through late
    ''' binding because the return type is the non-generic IEnumerable.
    ''' </summary>
    Public Function RaggruppaFile(ByVal pathInput As String, ByVal formatoFile As String) As IEnumerable
        Dim di As New DirectoryInfo(pathInput)
        Dim fiArr As FileInfo()
        Try
            ' In the file pattern, * is a wildcard
            fiArr = di.GetFiles("*." & formatoFile & "*")

            ' GroupBy groups the elements in the IEnumerable collection fiArr
            ' based on the first four characters of the FileInfo.Name property
            Return From file In fiArr
                   Group file By cod = file.Name.Substring(0, 4)
                   Into fileGroup = Group
                   Select New With {cod, fileGroup}

        Catch ex As Exception
            logger.Error("Errore nel raggruppamento file " & pathInput & " (funzione RaggruppaFile): " & ex.Message & "; " & ex.StackTrace)
            Return Nothing
        Finally
            di = Nothing
            fiArr = Nothing
        End Try
    End Function

End Class

End Namespace
