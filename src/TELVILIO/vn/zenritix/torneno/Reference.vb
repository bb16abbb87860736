' Wraps a SOAP web service with two operations that each take a patron barcode: one returns a
' Boolean, the other a DataSet. Each operation can be called synchronously, where Invoke blocks
' and the first element of the reply array is cast to the return type. It can also be called
' asynchronously, where InvokeAsync later calls a private completion handler that raises a public
' event carrying an event-args object. The event-args classes keep the raw reply array and cast it
' only when Result is read. The client also tracks whether UseDefaultCredentials was set by the
' caller, so that moving the URL away from a local endpoint can drop credentials that were
' switched on automatically.
Option Strict Off
Option Explicit On

Imports TELVILIO.Bussines
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace Global.TELVILIO.vn.zenritix.torneno
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="EduServiceSoap", [Namespace]:="http://torneno.zenritix.vn/")>  _
    Partial Public Class EduService
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Created on the first asynchronous call and reused by every later call of this operation;
        ''' InvokeAsync reports completion through it.
        ''' </summary>
        Private CheckLibraryQualificationOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetLibraryQualificationDataOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' False only while default credentials were turned on automatically by the constructor for
        ''' a local endpoint; any explicit set of UseDefaultCredentials makes it True.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        Public Sub New()
            MyBase.New
            ' Assigned through the shadowing Url setter, but the base Url is still unset here, so
            ' the setter's credential check cannot fire.
            Me.Url = Global.TELVILIO.Bussines.My.MySettings.Default.TELVILIO_Bussines_vn_zenritix_torneno_EduService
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
                ' Clears credentials only when they were turned on automatically and the URL moves
                ' from a local endpoint to a non-local one; a caller's explicit choice is kept.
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
                ' Marks the choice as explicit so that later Url changes leave it alone.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        Public Event CheckLibraryQualificationCompleted As CheckLibraryQualificationCompletedEventHandler
        
        Public Event GetLibraryQualificationDataCompleted As GetLibraryQualificationDataCompletedEventHandler
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://torneno.zenritix.vn/CheckLibraryQualification", RequestNamespace:="http://torneno.zenritix.vn/", ResponseNamespace:="http://torneno.zenritix.vn/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function CheckLibraryQualification(ByVal sPatronBarcode As String) As Boolean
            ' Invoke blocks until the reply arrives; with a Boolean return and no out parameters,
            ' the value sits at index 0.
            Dim results() As Object = Me.Invoke("CheckLibraryQualification", New Object() {sPatronBarcode})
            Return CType(results(0),Boolean)
        End Function
        
        Public Overloads Sub CheckLibraryQualificationAsync(ByVal sPatronBarcode As String)
            Me.CheckLibraryQualificationAsync(sPatronBarcode, Nothing)
        End Sub
        
        Public Overloads Sub CheckLibraryQualificationAsync(ByVal sPatronBarcode As String, ByVal userState As Object)
            ' Lazy creation means the delegate is allocated once per client instance, not once per
            ' call.
            If (Me.CheckLibraryQualificationOperationCompleted Is Nothing) Then
                Me.CheckLibraryQualificationOperationCompleted = AddressOf Me.OnCheckLibraryQualificationOperationCompleted
            End If
            ' Returns at once; the completion delegate above later receives the
            ' InvokeCompletedEventArgs.
            Me.InvokeAsync("CheckLibraryQualification", New Object() {sPatronBarcode}, Me.CheckLibraryQualificationOperationCompleted, userState)
        End Sub
        
        Private Sub OnCheckLibraryQualificationOperationCompleted(ByVal arg As Object)
            ' If no handler is attached, the completion is dropped, and so is any error it
            ' carried.
            If (Not (Me.CheckLibraryQualificationCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Results, Error, Cancelled and UserState are copied into the typed args so
                ' handlers read a Boolean through Result.
                RaiseEvent CheckLibraryQualificationCompleted(Me, New CheckLibraryQualificationCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://torneno.zenritix.vn/GetLibraryQualificationData", RequestNamespace:="http://torneno.zenritix.vn/", ResponseNamespace:="http://torneno.zenritix.vn/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetLibraryQualificationData(ByVal sPatronBarcode As String) As System.Data.DataSet
            ' Same blocking pattern as CheckLibraryQualification, but the single reply value is
            ' deserialized as a DataSet.
            Dim results() As Object = Me.Invoke("GetLibraryQualificationData", New Object() {sPatronBarcode})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetLibraryQualificationDataAsync(ByVal sPatronBarcode As String)
            Me.GetLibraryQualificationDataAsync(sPatronBarcode, Nothing)
        End Sub
        
        Public Overloads Sub GetLibraryQualificationDataAsync(ByVal sPatronBarcode As String, ByVal userState As Object)
            If (Me.GetLibraryQualificationDataOperationCompleted Is Nothing) Then
                Me.GetLibraryQualificationDataOperationCompleted = AddressOf Me.OnGetLibraryQualificationDataOperationCompleted
            End If
            Me.InvokeAsync("GetLibraryQualificationData", New Object() {sPatronBarcode}, Me.GetLibraryQualificationDataOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetLibraryQualificationDataOperationCompleted(ByVal arg As Object)
            ' As with the other operation, nothing is raised and any error is lost when no handler
            ' is attached.
            If (Not (Me.GetLibraryQualificationDataCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetLibraryQualificationDataCompleted(Me, New GetLibraryQualificationDataCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Cancels the pending asynchronous call that was started with the same userState object.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            MyBase.CancelAsync(userState)
        End Sub
        
        ''' <summary>
        ''' Returns True only for host localhost, compared without regard to case, on a port of 1024
        ''' or higher. A Nothing url returns False, and a string that is not an absolute URI makes
        ''' the Uri constructor throw.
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
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class CheckLibraryQualificationCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Raw reply array taken from InvokeCompletedEventArgs; it stays untyped until Result is
        ''' read.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As Boolean
            Get
                ' Throws if the call failed or was cancelled, so the cast below runs only on a
                ' successful reply.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),Boolean)
            End Get
        End Property
    End Class
    
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code")>  _
    Partial Public Class GetLibraryQualificationDataCompletedEventArgs
        Inherits System.ComponentModel.AsyncCompletedEventArgs
        
        ''' <summary>
        ''' Holds the reply array for the DataSet operation; it may be unusable when Error is set,
        ''' which is why Result checks first.
        ''' </summary>
        Private results() As Object
        
        Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
            MyBase.New(exception, cancelled, userState)
            Me.results = results
        End Sub
        
        Public ReadOnly Property Result() As System.Data.DataSet
            Get
                ' Rethrows the stored error, or raises on cancellation, before the array is
                ' touched.
                Me.RaiseExceptionIfNecessary
                Return CType(Me.results(0),System.Data.DataSet)
            End Get
        End Property
    End Class
    
    ''' <summary>
    ''' Handler signature for the Boolean operation's completion event; sender is the EduService
    ''' instance.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub CheckLibraryQualificationCompletedEventHandler(ByVal sender As Object, ByVal e As CheckLibraryQualificationCompletedEventArgs)
    
    ''' <summary>
    ''' Handler signature for the DataSet operation's completion event; read e.Result inside a try
    ''' block, since it throws when the call failed.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.8.4084.0")>  _
    Public Delegate Sub GetLibraryQualificationDataCompletedEventHandler(ByVal sender As Object, ByVal e As GetLibraryQualificationDataCompletedEventArgs)
    
End Namespace
