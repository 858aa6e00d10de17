Imports System.ComponentModel
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace wr_gaw_transonline

    ''' <summary>
    ''' Proxy of the portal's gaws_ftransonline web service, used by Gestione_Timb_Online when
    ''' [GLOBAL] MODALITA is not "1". Url is set by the caller before each call.
    ''' </summary>
    <WebServiceBinding(Name:="gaws_ftransonlineWSServiceSoapBinding", [Namespace]:="http://gaws_ftransonline.ws.localhost/")> _
    Partial Public Class gaws_ftransonlineWSService
        Inherits SoapHttpClientProtocol

        ''' <summary>
        ''' Sends one online transaction and returns the portal's answer, "OK|OK|..." for an
        ''' accepted badge or "OK|KO|..." for a refused one.
        ''' </summary>
        <SoapDocumentMethod("", RequestNamespace:="http://gaws_ftransonline.ws.localhost/", ResponseNamespace:="http://gaws_ftransonline.ws.localhost/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)> _
        Public Function gaws_ftransonline_Run(ByVal m_UserName As String, ByVal m_Password As String, ByVal m_Company As String, ByVal pANMACTER As String, ByVal pIDSYSTEM As String, ByVal pIDTERM As String, ByVal pDATE As String, ByVal pTIME As String, ByVal pVERSUS As String, ByVal pTICKET As String, ByVal pCAUSAL As String) As <XmlElement("return")> String
            Dim results() As Object = Me.Invoke("gaws_ftransonline_Run", New Object() {m_UserName, m_Password, m_Company, pANMACTER, pIDSYSTEM, pIDTERM, pDATE, pTIME, pVERSUS, pTICKET, pCAUSAL})
            Return CType(results(0), String)
        End Function
    End Class

    ''' <summary>
    ''' Carries the answer of an asynchronous gaws_ftransonline_Run to a
    ''' gaws_ftransonline_RunCompletedEventHandler.
    ''' </summary>
    Public Class gaws_ftransonline_RunCompletedEventArgs
        Inherits AsyncCompletedEventArgs

        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        Public ReadOnly Property Result() As String
            Get
                Me.RaiseExceptionIfNecessary()
                Return CType(Me.results(0), String)
            End Get
        End Property
    End Class

End Namespace
