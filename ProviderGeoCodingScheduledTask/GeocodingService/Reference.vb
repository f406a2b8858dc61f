' Wraps a SOAP web service with one operation, GetLatLong, which sends an address string and
' returns a string reply. The call can block, or it can run asynchronously and deliver its result
' through the GetLatLongCompleted event. The client reads its endpoint from application settings
' and turns on default credentials when that endpoint is localhost on a high port. The Url and
' UseDefaultCredentials properties share a flag, so a later change of endpoint can undo only a
' credential setting the constructor made itself. Asynchronous completion passes through a private
' callback that repackages the protocol's results into GetLatLongCompletedEventArgs, whose Result
' property throws if the call failed or was cancelled.
Option Strict On
Option Explicit On

Imports System
Imports System.ComponentModel
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace GeocodingService
    
    <System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="svcGeoSearchSoap", [Namespace]:="http://svcGeoSearch/"),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class svcGeoSearch
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol

        ''' <summary>
        ''' Callback handed to InvokeAsync; it is created on the first asynchronous call and reused
        ''' by later ones.
        ''' </summary>
        Private GetLatLongOperationCompleted As System.Threading.SendOrPostCallback

        ''' <summary>
        ''' False only when the constructor itself turned on default credentials for a local
        ''' endpoint; any assignment through the UseDefaultCredentials property sets it True, so the
        ''' Url setter then leaves the caller's choice alone.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean

        '''<remarks/>
        Public Sub New()
            MyBase.New()
            Me.Url = Global.ProviderGeoCodingScheduledTask.My.MySettings.Default.ProviderGeoCodingScheduledTask_GeocodingService_svcGeoSearch
            ' For example, an endpoint on host localhost at port 8080 turns on default credentials
            ' here, while any other host, or localhost on a port below 1024, leaves the base class
            ' setting untouched.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                Me.UseDefaultCredentials = true
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub

        Public Shadows Property Url() As String
            Get
                Return MyBase.Url
            End Get
            Set
                ' Clears default credentials only when moving from a local endpoint to a non-local
                ' one and the constructor, not the caller, enabled them; moving between two local
                ' endpoints keeps them.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    MyBase.UseDefaultCredentials = false
                End If
                MyBase.Url = value
            End Set
        End Property

        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                MyBase.UseDefaultCredentials = value
                ' Marks the choice as the caller's even when the value assigned is False.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property

        '''<remarks/>
        Public Event GetLatLongCompleted As GetLatLongCompletedEventHandler

        '''<remarks/>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://svcGeoSearch/GetLatLong", RequestNamespace:="http://svcGeoSearch/", ResponseNamespace:="http://svcGeoSearch/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLatLong(ByVal address As String) As String
            ' Invoke sends the SOAP request synchronously and returns the reply's output values;
            ' the first element is the operation's return string.
            Dim results() As Object = Me.Invoke("GetLatLong", New Object() {address})
            Return CType(results(0),String)
        End Function

        '''<remarks/>
        Public Overloads Sub GetLatLongAsync(ByVal address As String)
            Me.GetLatLongAsync(address, Nothing)
        End Sub

        '''<remarks/>
        Public Overloads Sub GetLatLongAsync(ByVal address As String, ByVal userState As Object)
            If (Me.GetLatLongOperationCompleted Is Nothing) Then
                Me.GetLatLongOperationCompleted = AddressOf Me.OnGetLatLongOperationCompleted
            End If
            ' The callback runs when the call finishes and receives InvokeCompletedEventArgs
            ' carrying the results, error, cancellation flag and userState.
            Me.InvokeAsync("GetLatLong", New Object() {address}, Me.GetLatLongOperationCompleted, userState)
        End Sub

        Private Sub OnGetLatLongOperationCompleted(ByVal arg As Object)
            ' With no subscribers the completion is dropped and the reply is not seen by anyone.
            If (Not (Me.GetLatLongCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetLatLongCompleted(Me, New GetLatLongCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub

        '''<remarks/>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' Cancels the pending asynchronous call that was started with the same userState
            ' object.
            MyBase.CancelAsync(userState)
        End Sub

        ''' <summary>
        ''' Returns False for Nothing; otherwise New Uri throws on text that is not a valid absolute
        ''' URI. The host comparison ignores case, so LOCALHOST also matches, and a localhost URI
        ''' with no explicit port takes the scheme default, such as 80 for http, and so returns
        ''' False.
        ''' </summary>
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                Return false
            End If
            Dim wsUri As System.Uri = New System.Uri(url)
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                Return true
            End If
            Return false
        End Function
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetLatLongCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs

        ''' <summary>
        ''' Output values of the completed call, kept so Result can read the first one.
        ''' </summary>
        Private results() As Object

        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub

        '''<remarks/>
        Public ReadOnly Property Result() As String
            Get
                ' Throws instead of returning when the call ended with an error or was cancelled,
                ' so handlers should check Error and Cancelled before reading Result.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),String)
            End Get
        End Property
    End Class

    '''<remarks/>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")>  _
    Public Delegate Sub GetLatLongCompletedEventHandler(ByVal sender As Object, ByVal e As GetLatLongCompletedEventArgs)

End Namespace
