Imports it.dalbeno.norratra.Cxf2ShapeConverter.talsatorEnums

Namespace objects
''' <summary>
''' Plain data holder with public fields and no checks. Arrays and lists stay Nothing until the
''' filling code assigns them.
''' </summary>
Public Class Caratt_bordo
    Public NomeFile As String                                 'nome file cxf
    Public Tipo As Integer                                    'tipo 1=esterno,2=interno
    Public Cod_Bordo As String                                'cod_bordo da attributo Cod_Bordo del file cxf
    Public D_Car As Integer
    Public A_Car As Double
    Public P_Esterno() As Double                              'coordinate del punto di riferimento quadro esterno
    Public P_Interno() As Double                              'coordinate del punto di riferimento quadro interno
    Public N_Isole As Long                                'numero di isole del bordo
    Public Coord_Bordo(,) As Double                           'coordinate dei nodi del bordo
    Public Coord_BordoIsola(,) As Double                      'coordinate dei nodi del bordo iesimo
    ''' <summary>
    ''' Untyped ArrayList: elements come back as Object and must be cast when read.
    ''' </summary>
    Public Coord_BordoIsole As ArrayList
    Public Scrivere As Boolean                                'bordo da scrivere/non scrivere (valido in base choice tematica)
    Public ScrivereText As Boolean
    ''' <summary>
    ''' X and Y are held in separate arrays, so index i in an X array pairs with index i in the
    ''' matching Y array.
    ''' </summary>
    Public CoordVerticiX() As Double                          'coordinate vertici in array separati x
    Public CoordVerticiY() As Double                          'coordinate vertici in array separati y
    Public CoordVerticiX_CS() As Double                          'coordinate vertici in array separati x CS (Coordinate globali)
    Public CoordVerticiY_CS() As Double                          'coordinate vertici in array separati Y CS (Coordinate globali)
    ''' <summary>
    ''' Vertex counts are Long, which is 64-bit in VB.NET, unlike the Integer counters used
    ''' elsewhere in these classes.
    ''' </summary>
    Public NverticiBordo As Long
    Public NverticiIsole() As Long
    Public NverticiIsolaSingola As Long
    Public NverticiTot As Long
End Class
Public Class Caratt_Fiduciale
    Public CodiceSim As Integer                             'codice simbolo come da allegati come da attributo CODICE del file CXf
    Public valore As String                                 'valore come da attributo VALORE del file CXF
    Public interno As Boolean                               'se il fiduciale è interno al quadro o interseca il quadro esterno.Se intersec quadro esterno = interno=false
    Public Coord_FIduciale() As Double                      'coordinate del punto di inserimento del simbolo (coordinate globali della mappa di acquisizione)
    Public Coord_TestoFid() As Double
    Public Scrivere As Boolean                              'fiduciale da scrivere/non scrivere (dipende dalla choice tematica)
    Public ScrivereText As Boolean
End Class
Public Class Caratt_libretto
    Public Prot As String                                                                                   'protocollo del libretto
    Public Tratto As Integer
    Public N_VerticiLib As Long                                    'numero di punti della polilinea
    Public CoordVerticiLib(,) As Double                                              'coordinate della polillinea
    Public scrivere As Boolean
End Class
Public Class Caratt_Linea
    Public Tratto As Integer                               'tratto linea
    Public linea As Integer                                'tipo di linea
    Public N_VerticiLinea As Long                      'numero punti polilinea
    Public Coord_Polilinea(,) As Double                'coordinate della polilinea (coordinate globali della mappa di acquisizione)
    Public interno As Boolean                              'attributo interno della linea
    Public scrittura As Boolean
End Class
Public Class Caratt_Raster
    Public NomeR As String                             'nome file .bmp
    Public Coord_VerticiRaster(,) As Double            'coordinate dei punti della polilinea
    Public Scrivere As Boolean
End Class
Public Class Caratt_Simbolo
    Public Codice As Integer                          'codice come da attributo CODICE file Cxf
    Public angoloSim As Double                        'angolo rotazione del simbolo
    Public interno As Boolean                         'simbolo interno o esterno al quadro esterno della cartografia
    Public Coord_Punto() As Double                    'coordinate punto inserimento simbolo (coordinate globali mappa acquisizione)
    Public Scrivere As Boolean                       'Simbolo da scrivere/non scrivere (dipende dalla choice tematica)
End Class
Public Class Caratt_Testo
    Public Dir_sup As Boolean                        'Testo con direzione scrittura verso l'alto
    Public contenuto As String                       'testo
    Public dimensione As Integer                     'dimensione testo
    Public angolo As Double                         'angolo inclinazione testo
    Public interno As Boolean                       'testo interno o esterno al quadro esterno della cartografia
    Public coord_testo() As Double                   'coordinate punto inserimento testo (Coordinate globali mappa acquisizione)
    Public Scrivere As Boolean
End Class

''' <summary>
''' All numeric fields default to 0 and the String fields to Nothing, so an unset origin cannot be
''' told apart from one holding zero values.
''' </summary>
Public Class DatiOrigini
    Public N As Double
    Public E As Double
    Public fiB As Double
    Public loB As Double
    Public fiH As Double
    Public loH As Double
    Public RoB As Double
    Public RoH As Double
    Public T1 As Double
    Public T2 As Double
    Public T3 As Double
    Public S As Double
    Public R1 As Double
    Public R2 As Double
    Public R3 As Double
    Public r As Double
    Public t As Double
    Public sigma As Double
    Public T1e As Double
    Public T2e As Double
    Public Se As Double
    Public R1e As Double
    Public R2e As Double
    Public l2B As Double
    Public da As Double
    Public metodo As String
    Public SeX As Double
    Public SeY As Double
    Public Sband As Double
    Public codiceOrigine As String
    Public nomeTrasformazione As String
    Public pathFogliGB As String
End Class

Public Class DatiPerComune

    Public FileLOG As Integer
    Public PathCsv As String
    Public pathcsvCompless As String
    Public XmlOriginiComune As Xml.XmlDocument
    Public XmlFogliGB As Xml.XmlDocument
    ''' <summary>
    ''' ListDictionary is a linked list with linear lookup, suited to few entries. Keys must be
    ''' unique: adding a duplicate throws.
    ''' </summary>
    Public ListMetadata As System.Collections.Specialized.ListDictionary
    Public PathDirCXFnew As String
    Public Censuario As Boolean
    Public TutteTab As Boolean
    Public TipiTratto() As Integer
    Public TipiLinea() As Integer
    Public ListaConfronti As ArrayList
    Public ListaReportCsv As System.Collections.Specialized.ListDictionary
    Public ListeShape As System.Collections.Specialized.ListDictionary
    ''' <summary>
    ''' In VB.NET all three names are Integer, because the As clause applies to the whole list.
    ''' </summary>
    Public iLen6, i_codS, i_codA As Integer

End Class

''' <summary>
''' Bounds are Double, but numRecord is text and must be converted before any arithmetic.
''' </summary>
Public Class DatiRettangoloIngombro
    Public Xmin As Double
    Public Ymin As Double
    Public Xmax As Double
    Public Ymax As Double
    Public numRecord As String
End Class

''' <summary>
''' Dates, scale and record count are held as Strings. Only the four bounds at the end are numeric.
''' </summary>
Public Class DatiXmlMetadato
    Public NomeFeature As String
    Public SpiegazioneFeature As String
    Public Abstract As String
    Public SistRiferim As String
    Public Scala As String
    Public TipoGeom As String
    Public NumRecord As String
    Public Campi() As String
    Public TipoDatoCampi() As String
    Public UnitaMisuraCampi() As String
    Public DominioCampi() As String
    Public DescrizioneCampi() As String
    Public dataScaricoCXF As String
    Public DataCreazionemdb As String
    Public Comune As String
    Public ParoleChiave() As String

    'METADATA
    Public Nord As Double
    Public Sud As Double
    Public Est As Double
    Public Ovest As Double

End Class
Public Class InfoAreaOmogeneaCS
    Public nomeCSF As String
    Public ListaCXF As ArrayList
    Public NomeArea As String
End Class
''' <summary>
''' Counters mix Integer and Long. Origine and DatShape are Nothing until assigned, and DatShape is
''' an untyped Hashtable.
''' </summary>
Public Class InfoCXF
    Public Nmappa As Integer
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
    Public QuadroUnione As Boolean
    Public NomeFile As String
    Public Scala As Integer
    Public dataGeneraz As String
    Public Origine As DatiOrigini
    Public MappaGiàGB As Boolean
    Public rapportoAree As Double
    Public DatShape As Hashtable

End Class
Public Class InfoInput
    Public PathDirCXF As String
    Public PathDirOut As String
    Public CreaCXFnew As Boolean
    Public TipoLinea() As Integer
    Public TipoTratto() As Integer
    ''' <summary>
    ''' Nothing until a list is assigned, so a new InfoInput has no reference systems.
    ''' </summary>
    Public SistemiRif As List(Of TipoSistemaRiferimento)

End Class
Public Class InfoShape
    ''' <summary>
    ''' Native handles held as IntPtr, IntPtr.Zero by default. Nothing in this class opens or
    ''' releases them, so the code that opens them must close them.
    ''' </summary>
    Public FileShp As IntPtr
    Public FilDbf As IntPtr
    Public maxID As Integer
    Public PathShp As String


End Class
Public Class PathOut
    Public PathDirCS As String
    Public PathDirGB As String
    Public PathDirWG As String

End Class
End Namespace
