' SOAP client proxy for the assignment service, plus the data classes its messages carry.
' IncaricoWSLocalService turns each remote operation into a blocking method and a Begin/End pair.
' Each one packs its arguments into an object array, lets the base protocol serialize them with
' SOAP RPC encoding, and casts the first element of the returned array. The types chain together:
' getListaIncarichi yields IncaricoRef keys, getIncaricoInfo expands one into an IncaricoInfo
' holding AllegatoRef keys, and getAllegatoInfo turns one of those into an AllegatoInfo with file
' bytes. conferma acts on an IncaricoRef, and uploadPerizia sends AllegatoInfo items back.
Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace it.collaboratorionline.www

    ''' <summary>
    ''' The SoapInclude entry makes AttributiMapElement known to the serializer, since it appears
    ''' only as an array element inside IncaricoInfo.
    ''' </summary>
    <System.Web.Services.WebServiceBindingAttribute(Name:="IncaricoWSSoapBinding", [Namespace]:="https://www.assignments-portal.example/ws/services/IncaricoWS"),  _
     System.Xml.Serialization.SoapIncludeAttribute(GetType(AttributiMapElement)),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Public Class IncaricoWSLocalService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        Public Sub New()
            MyBase.New
            ' This is only the default endpoint; setting Url on an instance before calling
            ' redirects every operation.
            Me.Url = "https://www.assignments-portal.example/ws/services/IncaricoWS"
        End Sub

        ''' <summary>
        ''' RPC style with an empty SOAP action; the request and response namespaces differ, and the
        ''' return element name must match what the server sends.
        ''' </summary>
        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.assignment.claimsportal.lorviro.com", ResponseNamespace:="https://www.assignments-portal.example/ws/services/IncaricoWS")>  _
        Public Function getListaIncarichi(ByVal in0 As String) As <System.Xml.Serialization.SoapElementAttribute("getListaIncarichiReturn")> IncaricoRef()
            ' Invoke looks up this method's attributes by the name it is given, so the string must
            ' equal the proxy method's own name.
            Dim results() As Object = Me.Invoke("getListaIncarichi", New Object() {in0})
            ' Element 0 of results is the return value; a type mismatch makes CType throw
            ' InvalidCastException, while Nothing passes through as Nothing.
            Return CType(results(0),IncaricoRef())
        End Function

        Public Function BegingetListaIncarichi(ByVal in0 As String, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            ' Starts the same call without blocking; the callback fires on completion, and
            ' EndgetListaIncarichi must be called with the returned IAsyncResult to get the
            ' result.
            Return Me.BeginInvoke("getListaIncarichi", New Object() {in0}, callback, asyncState)
        End Function

        Public Function EndgetListaIncarichi(ByVal asyncResult As System.IAsyncResult) As IncaricoRef()
            ' EndInvoke waits for the call to finish and rethrows any fault raised during it.
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),IncaricoRef())
        End Function

        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.assignment.claimsportal.lorviro.com", ResponseNamespace:="https://www.assignments-portal.example/ws/services/IncaricoWS")>  _
        Public Function getIncaricoInfo(ByVal in0 As IncaricoRef) As <System.Xml.Serialization.SoapElementAttribute("getIncaricoInfoReturn")> IncaricoInfo
            ' in0 is normally one of the keys returned by getListaIncarichi.
            Dim results() As Object = Me.Invoke("getIncaricoInfo", New Object() {in0})
            Return CType(results(0),IncaricoInfo)
        End Function

        Public Function BegingetIncaricoInfo(ByVal in0 As IncaricoRef, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getIncaricoInfo", New Object() {in0}, callback, asyncState)
        End Function

        Public Function EndgetIncaricoInfo(ByVal asyncResult As System.IAsyncResult) As IncaricoInfo
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),IncaricoInfo)
        End Function

        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.assignment.claimsportal.lorviro.com", ResponseNamespace:="https://www.assignments-portal.example/ws/services/IncaricoWS")>  _
        Public Function getAllegatoInfo(ByVal in0 As AllegatoRef) As <System.Xml.Serialization.SoapElementAttribute("getAllegatoInfoReturn")> AllegatoInfo
            ' in0 normally comes from the allegatiRef array of an IncaricoInfo.
            Dim results() As Object = Me.Invoke("getAllegatoInfo", New Object() {in0})
            Return CType(results(0),AllegatoInfo)
        End Function

        Public Function BegingetAllegatoInfo(ByVal in0 As AllegatoRef, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("getAllegatoInfo", New Object() {in0}, callback, asyncState)
        End Function

        Public Function EndgetAllegatoInfo(ByVal asyncResult As System.IAsyncResult) As AllegatoInfo
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),AllegatoInfo)
        End Function

        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.assignment.claimsportal.lorviro.com", ResponseNamespace:="https://www.assignments-portal.example/ws/services/IncaricoWS")>  _
        Public Function conferma(ByVal in0 As IncaricoRef) As <System.Xml.Serialization.SoapElementAttribute("confermaReturn")> String
            Dim results() As Object = Me.Invoke("conferma", New Object() {in0})
            Return CType(results(0),String)
        End Function

        Public Function Beginconferma(ByVal in0 As IncaricoRef, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("conferma", New Object() {in0}, callback, asyncState)
        End Function

        Public Function Endconferma(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function

        <System.Web.Services.Protocols.SoapRpcMethodAttribute("", RequestNamespace:="http://ws.assignment.claimsportal.lorviro.com", ResponseNamespace:="https://www.assignments-portal.example/ws/services/IncaricoWS")>  _
        Public Function uploadPerizia(ByVal in0 As Long, ByVal in1() As AllegatoInfo) As <System.Xml.Serialization.SoapElementAttribute("uploadPeriziaReturn")> String
            ' The array order {in0, in1} must follow the parameter order, because RPC encoding
            ' writes the arguments by position.
            Dim results() As Object = Me.Invoke("uploadPerizia", New Object() {in0, in1})
            Return CType(results(0),String)
        End Function

        Public Function BeginuploadPerizia(ByVal in0 As Long, ByVal in1() As AllegatoInfo, ByVal callback As System.AsyncCallback, ByVal asyncState As Object) As System.IAsyncResult
            Return Me.BeginInvoke("uploadPerizia", New Object() {in0, in1}, callback, asyncState)
        End Function

        Public Function EnduploadPerizia(ByVal asyncResult As System.IAsyncResult) As String
            Dim results() As Object = Me.EndInvoke(asyncResult)
            Return CType(results(0),String)
        End Function
    End Class

    ''' <summary>
    ''' Public fields are serialized by name, so renaming one breaks the mapping to the server's
    ''' type in urn:IncaricoWS.
    ''' </summary>
    <System.Xml.Serialization.SoapTypeAttribute("IncaricoRef", "urn:IncaricoWS")>  _
    Public Class IncaricoRef

        Public COD_MANDATO_COM As Long

        Public COD_MANDATO_FORNIT As Long

        Public TIPO As Integer
    End Class

    <System.Xml.Serialization.SoapTypeAttribute("AllegatoInfo", "urn:IncaricoWS")>  _
    Public Class AllegatoInfo

        Public allegatoRef As AllegatoRef

        ''' <summary>
        ''' The bytes travel as base64 text, which is a third larger: a 300-byte file is sent as 400
        ''' characters.
        ''' </summary>
        <System.Xml.Serialization.SoapElementAttribute(DataType:="base64Binary")>  _
        Public documento() As Byte

        Public nomeFile As String
    End Class

    ''' <summary>
    ''' Five numeric fields that together identify one attachment; all five must be set for the
    ''' server to match it.
    ''' </summary>
    <System.Xml.Serialization.SoapTypeAttribute("AllegatoRef", "urn:IncaricoWS")>  _
    Public Class AllegatoRef

        Public COD_COMPAGNIA As Integer

        Public NUM_SINISTRO As Long

        Public PRG_DANN As Integer

        Public PRG_DOC As Integer

        Public PRG_INVIO As Integer
    End Class

    ''' <summary>
    ''' Unlike the other classes, this type is declared in the request namespace rather than
    ''' urn:IncaricoWS.
    ''' </summary>
    <System.Xml.Serialization.SoapTypeAttribute("AttributiMapElement", "http://ws.assignment.claimsportal.lorviro.com")>  _
    Public Class AttributiMapElement

        Public key As String

        Public value As String
    End Class

    <System.Xml.Serialization.SoapTypeAttribute("IncaricoInfo", "urn:IncaricoWS")>  _
    Public Class IncaricoInfo

        Public FILE_INI As String

        ''' <summary>
        ''' These keys are the inputs for getAllegatoInfo.
        ''' </summary>
        Public allegatiRef() As AllegatoRef

        Public attributi() As AttributiMapElement

        Public incaricoRef As IncaricoRef
    End Class
End Namespace
