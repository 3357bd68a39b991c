Namespace objects
    ''' <summary>
    ''' State for one opened file. rapportoAree divides the physical area by the map area, so 2000
    ''' m2 over 1000 m2 gives 2.0.
    ''' </summary>
    Public Class InfoCXF
        ' ### ATTRIBUTI OGGETTO
        Public Nmappa As Integer
        ''' <summary>
        ''' The counters mix Integer and Long, so totals must not be stored in an Integer.
        ''' </summary>
        Public Nstrada As Integer
        Public Nacqua As Integer
        Public Nedificio As Integer
        Public Nparticella As Integer
        Public NdirittiSuperficie As Integer
        Public NtestiEsterni As Long
        Public NtestiInterni As Long
        Public NsimboliEsterni As Long
        Public NsimboliInterni As Long
        Public NfiducialiEsterni As Long
        Public NfiducialiInterni As Long
        Public NlineeEsterne As Long
        Public NlineeInterne As Long
        Public NBordo As Long
        Public Ntesto As Long
        Public NSimbolo As Long
        Public Nfiduciale As Long
        Public Nlinea As Long
        Public NriferimentoRaster As Long
        Public Nlibretto As Long
        Public Nlineacollstrada As Integer
        Public Nlineacollmappa As Integer
        Public Nlineacollparticella As Integer
        Public nlineacollacqua As Integer
        Public nlineacolledificio As Integer
        Public NcentroideParticRaster As Integer
        Public IDmappa As String
        Public contalinee As Integer
        Public Fondiario As Boolean
        ''' <summary>
        ''' QuadroUnione and Fondiario are independent flags. Both start False.
        ''' </summary>
        Public QuadroUnione As Boolean

        ' ### NOME FILE
        Public NomeFile As String

        ' ### SCALA CXF
        Public Scala As Integer

        ' ### DATI GENERAZIONE DEL CXF
        Public dataGeneraz As String

        ' ### INFO XML ORIGINI
        Public Origine As DatiOrigini

        'TRUE = L'area è già del Grid Base (QQU o QComune)
        Public MappaGiàGB As Boolean
        '<- Per le aree già GB il rapporto che esiste tra l'area del poligono fisico e l'area della mappa GB corrispondente. 
        ': _LISTA_DELLE_FISICA.M2 / _AREAMAPPA_
        Public rapportoAree As Double

        'Info mdb associato all'item aperto
        Public MdbCXF As InfoMDB


    End Class
End Namespace
