Imports System.Net
Imports System.ComponentModel
Imports System.Web.Services.Protocols

Namespace Global.OnlineAsset.Libraries.WebService.wsRef

    ''' <summary>
    ''' Handlers receive the client as sender and the reply in e.
    ''' </summary>
    Public Delegate Sub ReturnValueCompletedEventHandler(ByVal sender As Object, ByVal e As ReturnValueCompletedEventArgs)

    ''' <summary>
    ''' The client of the quote web service (SOAP, document/literal).
    ''' </summary>
    <System.Web.Services.WebServiceBinding(Name:="ServiceSoap", [Namespace]:="http://tempuri.org/")>
    Public Class Service
        Inherits SoapHttpClientProtocol

        Public Event ReturnValueCompleted As ReturnValueCompletedEventHandler

        ''' <summary>
        ''' KeepAlive and ProtocolVersion of every request this client makes.
        ''' </summary>
        Public MyKeepAlive As Boolean = True
        ''' <summary>
        ''' Both fields are read in GetWebRequest for each request, so a change applies to calls
        ''' made after it.
        ''' </summary>
        Public MyHttpVersion As Version = HttpVersion.Version11

        ''' <summary>
        ''' The base request is cast to HttpWebRequest to set KeepAlive and ProtocolVersion; a URL
        ''' that does not give an HTTP request fails the cast.
        ''' </summary>
        Protected Overrides Function GetWebRequest(ByVal uri As Uri) As WebRequest
            Dim Request As HttpWebRequest = CType(MyBase.GetWebRequest(uri), HttpWebRequest)
            Request.KeepAlive = MyKeepAlive
            Request.ProtocolVersion = MyHttpVersion
            Return Request
        End Function

        <SoapDocumentMethod("http://tempuri.org/ReturnValue", RequestNamespace:="http://tempuri.org/", ResponseNamespace:="http://tempuri.org/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=SoapParameterStyle.Wrapped)>
        Public Function ReturnValue(ByVal key As String, ByVal code As String, ByVal param As String) As String
            ' Invoke returns the reply's values in an array, and element 0 is the method's return
            ' value.
            Return CStr(Invoke("ReturnValue", New Object() {key, code, param})(0))
        End Function

        ''' <summary>
        ''' Sends ReturnValue without blocking; ReturnValueCompleted is raised on the caller's
        ''' SynchronizationContext.
        ''' </summary>
        Public Sub ReturnValueAsync(ByVal key As String, ByVal code As String, ByVal param As String)
            ' UserState is Nothing for every call made here.
            InvokeAsync("ReturnValue", New Object() {key, code, param}, AddressOf OnReturnValueCompleted, Nothing)
        End Sub

        Private Sub OnReturnValueCompleted(ByVal arg As Object)
            Dim Args As InvokeCompletedEventArgs = CType(arg, InvokeCompletedEventArgs)
            ' Results is passed on even when the call failed; only Result below guards against
            ' reading it then.
            RaiseEvent ReturnValueCompleted(Me, New ReturnValueCompletedEventArgs(Args.Results, Args.Error, Args.Cancelled, Args.UserState))
        End Sub

    End Class

    Public Class ReturnValueCompletedEventArgs
        Inherits AsyncCompletedEventArgs

        Private m_Results() As Object

        Friend Sub New(ByVal Results() As Object, ByVal Err As Exception, ByVal Cancelled As Boolean, ByVal UserState As Object)
            MyBase.New(Err, Cancelled, UserState)
            m_Results = Results
        End Sub

        ''' <summary>
        ''' The reply text; throws when the call failed or was cancelled.
        ''' </summary>
        Public ReadOnly Property Result() As String
            Get
                ' Throws a TargetInvocationException wrapping Error when the call failed, or an
                ' InvalidOperationException when it was cancelled; only otherwise is element 0
                ' read.
                RaiseExceptionIfNecessary()
                Return CStr(m_Results(0))
            End Get
        End Property

    End Class

End Namespace
