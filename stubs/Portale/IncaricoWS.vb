' STAND-IN for the portal's assignments service (the SOAP service that the program's proxy in
' src/it/collaboratorionline/www/Reference.vb calls): an ASMX web service with the same operations,
' namespaces and RPC/encoded format, working on the folder DATA given to Portale.exe:
'   DATA/incarichi/N/   assignment N: messaggio.ini is its FILE_INI, every other file an attachment;
'   DATA/confermati/N/  where conferma moves it;
'   DATA/perizie/N/     where uploadPerizia writes the documents of a report.
Imports System.IO
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization
Imports Portale.it.collaboratorionline.www

<WebService([Namespace]:="https://www.assignments-portal.example/ws/services/IncaricoWS"),
 WebServiceBinding(Name:="IncaricoWSSoapBinding", [Namespace]:="https://www.assignments-portal.example/ws/services/IncaricoWS"),
 SoapRpcService(RoutingStyle:=SoapServiceRoutingStyle.RequestElement),
 SoapInclude(GetType(AttributiMapElement))>
Public Class IncaricoWS
    Inherits WebService

    Private Const REQ As String = "http://ws.assignment.claimsportal.lorviro.com"
    Private Const RESP As String = "https://www.assignments-portal.example/ws/services/IncaricoWS"
    Private Const FILE_INI As String = "messaggio.ini"

    Private Shared Function Cartella(ByVal strNome As String, Optional ByVal lngIncarico As Long = -1) As String
        Dim strPath As String = Path.Combine(CStr(AppDomain.CurrentDomain.GetData("PortaleData")), strNome)
        If lngIncarico >= 0 Then strPath = Path.Combine(strPath, lngIncarico.ToString())
        Return strPath
    End Function

    ''' <summary>
    ''' The attachments of assignment N in name order; a missing assignment is a fault.
    ''' </summary>
    Private Shared Function Allegati(ByVal lngIncarico As Long) As String()
        Dim strDir As String = Cartella("incarichi", lngIncarico)
        If Not Directory.Exists(strDir) Then Throw New ArgumentException("Incarico " & lngIncarico & " inesistente")
        Dim files As New List(Of String)
        For Each strFile As String In Directory.GetFiles(strDir)
            If String.Compare(Path.GetFileName(strFile), FILE_INI, True) <> 0 Then files.Add(strFile)
        Next
        files.Sort(StringComparer.Ordinal)
        Return files.ToArray()
    End Function

    <WebMethod(), SoapRpcMethod("", RequestNamespace:=REQ, ResponseNamespace:=RESP)>
    Public Function getListaIncarichi(ByVal in0 As String) As <SoapElement("getListaIncarichiReturn")> IncaricoRef()
        Dim lista As New List(Of IncaricoRef)
        Dim lngIncarico As Long
        If Directory.Exists(Cartella("incarichi")) Then
            For Each strDir As String In Directory.GetDirectories(Cartella("incarichi"))
                If Long.TryParse(Path.GetFileName(strDir), lngIncarico) Then lista.Add(New IncaricoRef() With {.COD_MANDATO_FORNIT = lngIncarico})
            Next
        End If
        lista.Sort(Function(a, b) a.COD_MANDATO_FORNIT.CompareTo(b.COD_MANDATO_FORNIT))
        Return lista.ToArray()
    End Function

    <WebMethod(), SoapRpcMethod("", RequestNamespace:=REQ, ResponseNamespace:=RESP)>
    Public Function getIncaricoInfo(ByVal in0 As IncaricoRef) As <SoapElement("getIncaricoInfoReturn")> IncaricoInfo
        Dim files() As String = Allegati(in0.COD_MANDATO_FORNIT)
        Dim info As New IncaricoInfo()
        info.incaricoRef = in0
        info.FILE_INI = File.ReadAllText(Path.Combine(Cartella("incarichi", in0.COD_MANDATO_FORNIT), FILE_INI))
        info.allegatiRef = New AllegatoRef(files.Length - 1) {}
        For i As Integer = 0 To files.Length - 1
            info.allegatiRef(i) = New AllegatoRef() With {.NUM_SINISTRO = in0.COD_MANDATO_FORNIT, .PRG_DOC = i + 1}
        Next
        Return info
    End Function

    <WebMethod(), SoapRpcMethod("", RequestNamespace:=REQ, ResponseNamespace:=RESP)>
    Public Function getAllegatoInfo(ByVal in0 As AllegatoRef) As <SoapElement("getAllegatoInfoReturn")> AllegatoInfo
        Dim strFile As String = Allegati(in0.NUM_SINISTRO)(in0.PRG_DOC - 1)
        Dim info As New AllegatoInfo()
        info.allegatoRef = in0
        info.documento = File.ReadAllBytes(strFile)
        info.nomeFile = Path.GetFileName(strFile)
        Return info
    End Function

    <WebMethod(), SoapRpcMethod("", RequestNamespace:=REQ, ResponseNamespace:=RESP)>
    Public Function conferma(ByVal in0 As IncaricoRef) As <SoapElement("confermaReturn")> String
        Directory.CreateDirectory(Cartella("confermati"))
        Directory.Move(Cartella("incarichi", in0.COD_MANDATO_FORNIT), Cartella("confermati", in0.COD_MANDATO_FORNIT))
        Return "OK"
    End Function

    ''' <summary>
    ''' Accepts a report only for an assignment that was issued, still open or confirmed.
    ''' </summary>
    <WebMethod(), SoapRpcMethod("", RequestNamespace:=REQ, ResponseNamespace:=RESP)>
    Public Function uploadPerizia(ByVal in0 As Long, ByVal in1() As AllegatoInfo) As <SoapElement("uploadPeriziaReturn")> String
        If Not Directory.Exists(Cartella("incarichi", in0)) And Not Directory.Exists(Cartella("confermati", in0)) Then
            Return "Incarico " & in0 & " non emesso: perizia rifiutata"
        End If
        Dim strDir As String = Directory.CreateDirectory(Cartella("perizie", in0)).FullName
        For Each allegato As AllegatoInfo In in1
            File.WriteAllBytes(Path.Combine(strDir, Path.GetFileName(allegato.nomeFile)), allegato.documento)
        Next
        Return "OK"
    End Function

End Class
