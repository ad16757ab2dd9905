Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Diagnostics
Imports System.Web.Services
Imports System.Web.Services.Protocols
Imports System.Xml.Serialization

Namespace OscarWS
    
    ''' <summary>
    ''' This is the client for the catalogue SOAP service. Every operation comes in three forms.
    ''' There is a blocking function that returns the response. There is an XxxAsync method whose
    ''' result arrives through the matching XxxCompleted event. There is also an overload of
    ''' XxxAsync that takes a userState, used to tell concurrent calls apart and to cancel one. The
    ''' binding name and namespace here, like the action and namespaces on each method, must match
    ''' the service description. DebuggerStepThrough makes the debugger step over these method
    ''' bodies, and DesignerCategory keeps the class out of the component designer.
    ''' </summary>
    <System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "4.6.1586.0"),  _
     System.Diagnostics.DebuggerStepThroughAttribute(),  _
     System.ComponentModel.DesignerCategoryAttribute("code"),  _
     System.Web.Services.WebServiceBindingAttribute(Name:="TeltenixASPwebserviceSoap", [Namespace]:="http://teltenix.com.au/")>  _
    Public Class TeltenixASPwebservice
        Inherits System.Web.Services.Protocols.SoapHttpClientProtocol
        
        ''' <summary>
        ''' Each field caches the completion callback for one operation. It stays Nothing until that
        ''' operation is first started asynchronously.
        ''' </summary>
        Private GetStatusOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Created on the first VehicleInfoAsync call that goes through the four-argument overload.
        ''' Every three-argument call reaches that overload by delegation, so both forms share this
        ''' one delegate.
        ''' </summary>
        Private VehicleInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Kept apart from the VehicleInfo field because its target,
        ''' OnVehicleInfoCOperationCompleted, raises VehicleInfoCCompleted. If one field served both
        ''' operations, completions of one would be routed to the other's event.
        ''' </summary>
        Private VehicleInfoCOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPartIdOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completes GetPartDetails calls, which carry their part key as a Long, unlike the Integer
        ''' key sent by GetPicDim.
        ''' </summary>
        Private GetPartDetailsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' PartGroupsSubset and PartGroups send the same two arguments, so this separate field is
        ''' what keeps their asynchronous completions on separate events.
        ''' </summary>
        Private PartGroupsSubsetOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PartGroupsSubsetCOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PartGroupsVehicleCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' PartGroupsVehicleC and PartGroupsSubGroupsVehicleC take identical parameter lists. Only
        ''' this field, its handler and the operation name keep their asynchronous results apart.
        ''' </summary>
        Private PartGroupsSubGroupsVehicleCOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PartGroupsOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PartGroupsCOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PartGroupsSubGroupsCOperationCompleted As System.Threading.SendOrPostCallback
        
        Private SubGroupsOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completes SubGroupsC calls, which send seven values, the last being CallingMethod.
        ''' </summary>
        Private SubGroupsCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' First of four callbacks for the PartsList family. PartsList and PartsListA send
        ''' identical arguments, so each completion reaches the right event only through its own
        ''' field.
        ''' </summary>
        Private PartsListOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PartsListAOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PartsListBOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PartsListCOperationCompleted As System.Threading.SendOrPostCallback
        
        Private PartListingInfoOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' First of four callbacks for the VehicleQuery family, whose calls send between sixteen
        ''' and twenty-two values.
        ''' </summary>
        Private VehicleQueryOperationCompleted As System.Threading.SendOrPostCallback
        
        Private VehicleQueryAOperationCompleted As System.Threading.SendOrPostCallback
        
        Private VehicleQueryBOperationCompleted As System.Threading.SendOrPostCallback
        
        Private VehicleQueryCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completes AdminA calls, one of the two operations here that send the arrays SC and CL.
        ''' </summary>
        Private AdminAOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' Completes AdvancedCTest calls, the one operation whose request carries no UserId or
        ''' AuthCode.
        ''' </summary>
        Private AdvancedCTestOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AdvancedCOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AdminVOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' GetPicDim and GetPicDimC each keep their own callback, although both send an Integer
        ''' PartId.
        ''' </summary>
        Private GetPicDimOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetPicDimCOperationCompleted As System.Threading.SendOrPostCallback
        
        Private AdvancedVinCOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' First of three callbacks for the GetRich operations, which all start with UserId and
        ''' AuthCode.
        ''' </summary>
        Private GetRichCategoriesOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetRichPartNumbersOperationCompleted As System.Threading.SendOrPostCallback
        
        Private GetRichTextOperationCompleted As System.Threading.SendOrPostCallback
        
        ''' <summary>
        ''' This is False only while default credentials were switched on automatically because the
        ''' start address was local. It becomes True once a caller assigns UseDefaultCredentials,
        ''' and it starts as True when the configured address is not local.
        ''' </summary>
        Private useDefaultCredentialsSetExplicitly As Boolean
        
        ''' <summary>
        ''' The address comes from application settings, and the credential mode depends on whether
        ''' that address is a development server on this machine. Url is assigned before the local
        ''' test so that the test reads the configured value and not the base default.
        ''' </summary>
        Public Sub New()
            ' The base protocol constructor runs before any member of this class is touched, so
            ' the shadowed Url setter below acts on a fully built base object.
            MyBase.New
            ' The address is read from the application settings once, when the instance is built.
            ' Changing the setting later does not affect instances that already exist. This
            ' assignment goes through the shadowed Url setter, so its credential check runs
            ' against whatever address the base held before.
            Me.Url = My.MySettings.Default.DraleRex_OscarWS_TeltenixASPwebservice
            ' Me.Url returns MyBase.Url, so the test sees the settings value just stored. For
            ' example, host localhost on port 8080 gives True, while the same host with no port
            ' gives False because Uri reports the scheme's default port 80.
            If (Me.IsLocalFileSystemWebService(Me.Url) = true) Then
                ' Assigning through the shadowed property turns default credentials on and, as a
                ' side effect, sets the tracking flag to True.
                Me.UseDefaultCredentials = true
                ' This must follow the assignment above. Swapped, the flag would end True, and the
                ' Url setter would never switch default credentials off when the address later
                ' leaves localhost.
                Me.useDefaultCredentialsSetExplicitly = false
            Else
                ' For a non-local start address the flag is True from the start, so the Url setter
                ' never changes credentials afterwards. This holds even if the address is later
                ' pointed at localhost and then away again.
                Me.useDefaultCredentialsSetExplicitly = true
            End If
        End Sub
        
        ''' <summary>
        ''' This uses Shadows, not Overrides, so the credential tracking runs only when Url is set
        ''' through a variable of this class's type. Setting Url through a SoapHttpClientProtocol or
        ''' WebClientProtocol reference reaches the base property directly and skips the check. The
        ''' same applies to UseDefaultCredentials below.
        ''' </summary>
        Public Shadows Property Url() As String
            Get
                ' Reads straight through to the base, so it returns whatever was last stored,
                ' whether through this setter or through a base-typed reference.
                Return MyBase.Url
            End Get
            Set
                ' Worked case: the constructor stored localhost on port 8080 and no caller has
                ' touched UseDefaultCredentials, so the first two tests pass. A new remote host
                ' fails the third test, and credentials are switched off; localhost on port 9000
                ' leaves them on. Because AndAlso stops at the first False, the new value is
                ' parsed only when the old address was local and the flag is False.
                If (((Me.IsLocalFileSystemWebService(MyBase.Url) = true)  _
                            AndAlso (Me.useDefaultCredentialsSetExplicitly = false))  _
                            AndAlso (Me.IsLocalFileSystemWebService(value) = false)) Then
                    ' This goes through MyBase rather than Me so the flag stays False. The
                    ' shadowed setter would record this as a caller's choice, and later address
                    ' changes could then no longer adjust the credentials.
                    MyBase.UseDefaultCredentials = false
                End If
                ' The new address is stored after the credential decision. If parsing the new
                ' value above throws, both the old address and the credentials stay as they were.
                MyBase.Url = value
            End Set
        End Property
        
        ''' <summary>
        ''' Any assignment, True or False, marks the choice as explicit. After that, changing Url
        ''' never alters the credentials for the rest of this instance's life.
        ''' </summary>
        Public Shadows Property UseDefaultCredentials() As Boolean
            Get
                ' This can return True even though no caller asked for it, because the constructor
                ' turns default credentials on for a local address.
                Return MyBase.UseDefaultCredentials
            End Get
            Set
                ' The base property is written before the flag is set. The only way to change
                ' credentials and keep the Url setter's automatic behaviour is through MyBase, as
                ' the setter itself does.
                MyBase.UseDefaultCredentials = value
                ' Any assignment sets the flag, whether True or False. This property offers no way
                ' to hand control back to the Url setter.
                Me.useDefaultCredentialsSetExplicitly = true
            End Set
        End Property
        
        ''' <summary>
        ''' The Completed events are raised only for calls started with the matching XxxAsync
        ''' method. Blocking calls never raise them.
        ''' </summary>
        Public Event GetStatusCompleted As GetStatusCompletedEventHandler
        
        ''' <summary>
        ''' The backing field of this event is checked only when a VehicleInfo call finishes. A
        ''' handler attached after VehicleInfoAsync returns, but before the call completes,
        ''' therefore still receives the result.
        ''' </summary>
        Public Event VehicleInfoCompleted As VehicleInfoCompletedEventHandler
        
        ''' <summary>
        ''' If the last handler is removed before a VehicleInfoC call finishes, the completion
        ''' callback skips the event and that call's result is lost.
        ''' </summary>
        Public Event VehicleInfoCCompleted As VehicleInfoCCompletedEventHandler
        
        Public Event GetPartIdCompleted As GetPartIdCompletedEventHandler
        
        Public Event GetPartDetailsCompleted As GetPartDetailsCompletedEventHandler
        
        ''' <summary>
        ''' Raised for PartGroupsSubset only. Handlers on PartGroupsCompleted see nothing from a
        ''' PartGroupsSubsetAsync call, even though both operations send the same arguments.
        ''' </summary>
        Public Event PartGroupsSubsetCompleted As PartGroupsSubsetCompletedEventHandler
        
        Public Event PartGroupsSubsetCCompleted As PartGroupsSubsetCCompletedEventHandler
        
        Public Event PartGroupsVehicleCCompleted As PartGroupsVehicleCCompletedEventHandler
        
        Public Event PartGroupsSubGroupsVehicleCCompleted As PartGroupsSubGroupsVehicleCCompletedEventHandler
        
        Public Event PartGroupsCompleted As PartGroupsCompletedEventHandler
        
        Public Event PartGroupsCCompleted As PartGroupsCCompletedEventHandler
        
        Public Event PartGroupsSubGroupsCCompleted As PartGroupsSubGroupsCCompletedEventHandler
        
        Public Event SubGroupsCompleted As SubGroupsCompletedEventHandler
        
        Public Event SubGroupsCCompleted As SubGroupsCCompletedEventHandler
        
        ''' <summary>
        ''' Each PartsList variant has its own event. Code that starts PartsListCAsync must
        ''' subscribe to PartsListCCompleted, not to PartsListCompleted.
        ''' </summary>
        Public Event PartsListCompleted As PartsListCompletedEventHandler
        
        Public Event PartsListACompleted As PartsListACompletedEventHandler
        
        Public Event PartsListBCompleted As PartsListBCompletedEventHandler
        
        Public Event PartsListCCompleted As PartsListCCompletedEventHandler
        
        Public Event PartListingInfoCompleted As PartListingInfoCompletedEventHandler
        
        ''' <summary>
        ''' All overlapping VehicleQueryAsync calls raise this one event. Handlers can tell them
        ''' apart only through the UserState in the event args.
        ''' </summary>
        Public Event VehicleQueryCompleted As VehicleQueryCompletedEventHandler
        
        Public Event VehicleQueryACompleted As VehicleQueryACompletedEventHandler
        
        Public Event VehicleQueryBCompleted As VehicleQueryBCompletedEventHandler
        
        Public Event VehicleQueryCCompleted As VehicleQueryCCompletedEventHandler
        
        ''' <summary>
        ''' Raised once for each AdminAAsync call while a handler is attached, including calls that
        ''' end with Error set or with Cancelled True.
        ''' </summary>
        Public Event AdminACompleted As AdminACompletedEventHandler
        
        Public Event AdvancedCTestCompleted As AdvancedCTestCompletedEventHandler
        
        Public Event AdvancedCCompleted As AdvancedCCompletedEventHandler
        
        Public Event AdminVCompleted As AdminVCompletedEventHandler
        
        ''' <summary>
        ''' GetPicDim and GetPicDimC completions arrive on separate events, even when both are
        ''' called with the same PartId.
        ''' </summary>
        Public Event GetPicDimCompleted As GetPicDimCompletedEventHandler
        
        Public Event GetPicDimCCompleted As GetPicDimCCompletedEventHandler
        
        Public Event AdvancedVinCCompleted As AdvancedVinCCompletedEventHandler
        
        Public Event GetRichCategoriesCompleted As GetRichCategoriesCompletedEventHandler
        
        Public Event GetRichPartNumbersCompleted As GetRichPartNumbersCompletedEventHandler
        
        Public Event GetRichTextCompleted As GetRichTextCompletedEventHandler
        
        ''' <summary>
        ''' The message is document/literal and wrapped. The request element is named after the
        ''' operation, and each child element is named after a parameter. Renaming a parameter such
        ''' as AuthCode therefore changes the XML that is sent, and the service no longer finds the
        ''' value under the expected name. The action string must match the service's operation, or
        ''' the request is not routed to it.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/GetStatus", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetStatus(ByVal UserId As Integer, ByVal AuthCode As String) As Boolean
            ' Invoke looks this method up by the name string, reads the attributes above it, and
            ' serializes the array by position against the declared parameters. So the string must
            ' equal the .NET method name, and the array must list the arguments in declaration
            ' order. A SOAP fault returned by the server is thrown here as SoapException. An HTTP
            ' or connection failure comes out as WebException.
            Dim results() As Object = Me.Invoke("GetStatus", New Object() {UserId, AuthCode})
            ' With a Boolean return and no ByRef parameters, results holds exactly one element,
            ' the unwrapped return value.
            Return CType(results(0),Boolean)
        End Function
        
        ''' <summary>
        ''' The short overload passes Nothing as userState. A call started this way cannot be told
        ''' apart from other Nothing-state calls when it completes or when it is cancelled.
        ''' </summary>
        Public Overloads Sub GetStatusAsync(ByVal UserId As Integer, ByVal AuthCode As String)
            ' Passing Nothing here puts the callback caching and the InvokeAsync call in one
            ' place, the longer overload. Each operation's asynchronous logic therefore exists
            ' only once.
            Me.GetStatusAsync(UserId, AuthCode, Nothing)
        End Sub
        
        ''' <summary>
        ''' A non-Nothing userState must differ from the userState of any call still running on this
        ''' instance; reusing one is rejected by InvokeAsync. The same object is what CancelAsync
        ''' uses to find this call.
        ''' </summary>
        Public Overloads Sub GetStatusAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal userState As Object)
            ' The callback delegate is created on the first asynchronous call and reused
            ' afterwards, so later calls do not build a new one.
            If (Me.GetStatusOperationCompleted Is Nothing) Then
                ' AddressOf Me binds the delegate to this instance. The completion therefore runs
                ' against the client that started the call and raises that client's event.
                Me.GetStatusOperationCompleted = AddressOf Me.OnGetStatusOperationCompleted
            End If
            ' This returns at once while the request runs in the background. The completion
            ' callback is posted through the synchronization context current at this call. In a
            ' Windows Forms or WPF application, that means the Completed event is raised on the UI
            ' thread that started the call.
            Me.InvokeAsync("GetStatus", New Object() {UserId, AuthCode}, Me.GetStatusOperationCompleted, userState)
        End Sub
        
        ''' <summary>
        ''' This runs once for every call started with GetStatusAsync, whether it succeeded, failed
        ''' or was cancelled. The base class always passes InvokeCompletedEventArgs, so the cast
        ''' below holds.
        ''' </summary>
        Private Sub OnGetStatusOperationCompleted(ByVal arg As Object)
            ' GetStatusCompletedEvent is the hidden field Visual Basic declares for the
            ' GetStatusCompleted event. When nothing is subscribed, the result of the call is
            ' dropped without notice, including any error.
            If (Not (Me.GetStatusCompletedEvent) Is Nothing) Then
                ' The whole Results array goes into the event args, not just its first element.
                ' For a successful GetStatus call, that array carries the single Boolean.
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' Errors and cancellation are not thrown here. They travel in invokeArgs.Error and
                ' invokeArgs.Cancelled for the handler to check before it reads the result.
                RaiseEvent GetStatusCompleted(Me, New GetStatusCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends UserId, AuthCode and VehicleId in that order. From here on, every operation in the
        ''' class returns a DataSet rather than a scalar.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleInfo", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleInfo(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleId As Integer) As System.Data.DataSet
            ' The three entries line up with the parameters by index: 0 is UserId, 1 is AuthCode
            ' and 2 is VehicleId.
            Dim results() As Object = Me.Invoke("VehicleInfo", New Object() {UserId, AuthCode, VehicleId})
            ' A response without a result element leaves results(0) as Nothing, and CType passes
            ' Nothing through. Callers must check for Nothing before using Tables. The DataSet is
            ' rebuilt from the schema and data carried inline in the response.
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' Like every short overload in this class, it adds Nothing as userState and forwards all
        ''' other arguments unchanged.
        ''' </summary>
        Public Overloads Sub VehicleInfoAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleId As Integer)
            Me.VehicleInfoAsync(UserId, AuthCode, VehicleId, Nothing)
        End Sub
        
        Public Overloads Sub VehicleInfoAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleId As Integer, ByVal userState As Object)
            ' The check runs on every call, but the delegate is built only while the field is
            ' still Nothing.
            If (Me.VehicleInfoOperationCompleted Is Nothing) Then
                Me.VehicleInfoOperationCompleted = AddressOf Me.OnVehicleInfoOperationCompleted
            End If
            ' InvokeAsync takes the name of the synchronous VehicleInfo function, not of this Sub.
            ' It reads the same attributes and parameter list as the blocking call, so both must
            ' stay in step.
            Me.InvokeAsync("VehicleInfo", New Object() {UserId, AuthCode, VehicleId}, Me.VehicleInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleInfoOperationCompleted(ByVal arg As Object)
            ' When no handler is attached, neither the cast nor the event args object is built.
            If (Not (Me.VehicleInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The userState given to VehicleInfoAsync comes back as UserState. A handler uses
                ' it to match this completion to the call that started it.
                RaiseEvent VehicleInfoCompleted(Me, New VehicleInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The C variants append CallingIP, UserCookie and UserAccount after the core arguments.
        ''' Their order in the parameter list and in the object array is the element order in the
        ''' request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleInfoC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleInfoC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleId As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Six entries: indices 0 to 2 hold the core values, and 3 to 5 hold CallingIP,
            ' UserCookie and UserAccount. All three extras are Strings, so swapping two of them
            ' still compiles and sends each value under the other's element name.
            Dim results() As Object = Me.Invoke("VehicleInfoC", New Object() {UserId, AuthCode, VehicleId, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' Forwards the six arguments, plus Nothing as userState, to the seven-argument overload.
        ''' </summary>
        Public Overloads Sub VehicleInfoCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleId As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.VehicleInfoCAsync(UserId, AuthCode, VehicleId, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub VehicleInfoCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleId As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.VehicleInfoCOperationCompleted Is Nothing) Then
                Me.VehicleInfoCOperationCompleted = AddressOf Me.OnVehicleInfoCOperationCompleted
            End If
            ' This array must match the one in VehicleInfoC entry for entry, because InvokeAsync
            ' serializes it against that function's parameters.
            Me.InvokeAsync("VehicleInfoC", New Object() {UserId, AuthCode, VehicleId, CallingIP, UserCookie, UserAccount}, Me.VehicleInfoCOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleInfoCOperationCompleted(ByVal arg As Object)
            If (Not (Me.VehicleInfoCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event args carry only VehicleInfoC completions. A VehicleInfoCompleted
                ' handler never sees them.
                RaiseEvent VehicleInfoCCompleted(Me, New VehicleInfoCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Partialnumber keeps its lower-case n because the parameter name becomes the element name
        ''' in the request.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/GetPartId", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPartId(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartNumber As String, ByVal Partialnumber As Integer) As System.Data.DataSet
            ' Inside this Object array, swapping PartNumber and Partialnumber would still compile.
            ' The order here has to be checked against the parameter list by eye: the String at
            ' index 2, the Integer at index 3.
            Dim results() As Object = Me.Invoke("GetPartId", New Object() {UserId, AuthCode, PartNumber, Partialnumber})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' Adds Nothing as userState and forwards the four lookup values.
        ''' </summary>
        Public Overloads Sub GetPartIdAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartNumber As String, ByVal Partialnumber As Integer)
            Me.GetPartIdAsync(UserId, AuthCode, PartNumber, Partialnumber, Nothing)
        End Sub
        
        Public Overloads Sub GetPartIdAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartNumber As String, ByVal Partialnumber As Integer, ByVal userState As Object)
            If (Me.GetPartIdOperationCompleted Is Nothing) Then
                Me.GetPartIdOperationCompleted = AddressOf Me.OnGetPartIdOperationCompleted
            End If
            ' Sends the same four values as the blocking GetPartId, in the same order.
            Me.InvokeAsync("GetPartId", New Object() {UserId, AuthCode, PartNumber, Partialnumber}, Me.GetPartIdOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPartIdOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPartIdCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' A failed GetPartId call reaches the handler as an exception object in Error, not
                ' as a throw on this thread.
                RaiseEvent GetPartIdCompleted(Me, New GetPartIdCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' PartId is Long here, but Integer in GetPicDim, GetPicDimC and PartListingInfo. A value
        ''' such as 2147483648 obtained from this call cannot be passed to those methods: converting
        ''' it to Integer throws OverflowException.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/GetPartDetails", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPartDetails(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Long) As System.Data.DataSet
            ' PartId is boxed as a Long in this array, so the serializer writes it as a 64-bit
            ' value. GetPicDim boxes an Integer instead.
            Dim results() As Object = Me.Invoke("GetPartDetails", New Object() {UserId, AuthCode, PartId})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        ''' <summary>
        ''' PartId is Long to match the blocking function. An Integer argument widens to it without
        ''' loss.
        ''' </summary>
        Public Overloads Sub GetPartDetailsAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Long)
            Me.GetPartDetailsAsync(UserId, AuthCode, PartId, Nothing)
        End Sub
        
        Public Overloads Sub GetPartDetailsAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Long, ByVal userState As Object)
            If (Me.GetPartDetailsOperationCompleted Is Nothing) Then
                Me.GetPartDetailsOperationCompleted = AddressOf Me.OnGetPartDetailsOperationCompleted
            End If
            ' The Long PartId travels through the Object array unchanged in type, just as in the
            ' blocking call.
            Me.InvokeAsync("GetPartDetails", New Object() {UserId, AuthCode, PartId}, Me.GetPartDetailsOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPartDetailsOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPartDetailsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                ' The event args receive the DataSet results array from GetPartDetails untouched.
                ' Reading the DataSet out of it is left to GetPartDetailsCompletedEventArgs.
                RaiseEvent GetPartDetailsCompleted(Me, New GetPartDetailsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sends only the two credentials, as GetStatus does, but returns a DataSet.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartGroupsSubset", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartGroupsSubset(ByVal UserId As Integer, ByVal AuthCode As String) As System.Data.DataSet
            ' Index 0 is UserId and index 1 is AuthCode. PartGroups and GetRichCategories send the
            ' same two values, so the operation name is all that separates these requests.
            Dim results() As Object = Me.Invoke("PartGroupsSubset", New Object() {UserId, AuthCode})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartGroupsSubsetAsync(ByVal UserId As Integer, ByVal AuthCode As String)
            ' Adds Nothing as userState.
            Me.PartGroupsSubsetAsync(UserId, AuthCode, Nothing)
        End Sub
        
        Public Overloads Sub PartGroupsSubsetAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal userState As Object)
            If (Me.PartGroupsSubsetOperationCompleted Is Nothing) Then
                Me.PartGroupsSubsetOperationCompleted = AddressOf Me.OnPartGroupsSubsetOperationCompleted
            End If
            ' The name string must be PartGroupsSubset. Passing PartGroups here would run the
            ' other operation with the same arguments, and nothing would fail.
            Me.InvokeAsync("PartGroupsSubset", New Object() {UserId, AuthCode}, Me.PartGroupsSubsetOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartGroupsSubsetOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartGroupsSubsetCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartGroupsSubsetCompleted(Me, New PartGroupsSubsetCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' The three caller Strings follow the credentials directly, with no core value between
        ''' them. The element order is therefore UserId, AuthCode, CallingIP, UserCookie,
        ''' UserAccount.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartGroupsSubsetC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartGroupsSubsetC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Five entries in that order. PartGroupsC and PartGroupsSubGroupsC build the same
            ' list, and only the operation name differs.
            Dim results() As Object = Me.Invoke("PartGroupsSubsetC", New Object() {UserId, AuthCode, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartGroupsSubsetCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            ' Adds Nothing as userState to the five arguments.
            Me.PartGroupsSubsetCAsync(UserId, AuthCode, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub PartGroupsSubsetCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.PartGroupsSubsetCOperationCompleted Is Nothing) Then
                Me.PartGroupsSubsetCOperationCompleted = AddressOf Me.OnPartGroupsSubsetCOperationCompleted
            End If
            ' The same five entries as the blocking call.
            Me.InvokeAsync("PartGroupsSubsetC", New Object() {UserId, AuthCode, CallingIP, UserCookie, UserAccount}, Me.PartGroupsSubsetCOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartGroupsSubsetCOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartGroupsSubsetCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartGroupsSubsetCCompleted(Me, New PartGroupsSubsetCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' VehicleID is spelled with a capital D here, but VehicleInfo and VehicleInfoC use
        ''' VehicleId. Each spelling names an XML element, so neither can be changed to match the
        ''' other.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartGroupsVehicleC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartGroupsVehicleC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Six entries, with VehicleID at index 2. Its element name follows this parameter's
            ' capital-D spelling.
            Dim results() As Object = Me.Invoke("PartGroupsVehicleC", New Object() {UserId, AuthCode, VehicleID, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartGroupsVehicleCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            ' Adds Nothing as userState to the six arguments.
            Me.PartGroupsVehicleCAsync(UserId, AuthCode, VehicleID, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub PartGroupsVehicleCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.PartGroupsVehicleCOperationCompleted Is Nothing) Then
                Me.PartGroupsVehicleCOperationCompleted = AddressOf Me.OnPartGroupsVehicleCOperationCompleted
            End If
            ' The same six entries as PartGroupsVehicleC, VehicleID still at index 2.
            Me.InvokeAsync("PartGroupsVehicleC", New Object() {UserId, AuthCode, VehicleID, CallingIP, UserCookie, UserAccount}, Me.PartGroupsVehicleCOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartGroupsVehicleCOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartGroupsVehicleCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartGroupsVehicleCCompleted(Me, New PartGroupsVehicleCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same six parameters as PartGroupsVehicleC, in the same order and spelling. Only the
        ''' action string and the operation name differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartGroupsSubGroupsVehicleC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartGroupsSubGroupsVehicleC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Identical in content and order to the PartGroupsVehicleC array.
            Dim results() As Object = Me.Invoke("PartGroupsSubGroupsVehicleC", New Object() {UserId, AuthCode, VehicleID, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartGroupsSubGroupsVehicleCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.PartGroupsSubGroupsVehicleCAsync(UserId, AuthCode, VehicleID, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub PartGroupsSubGroupsVehicleCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.PartGroupsSubGroupsVehicleCOperationCompleted Is Nothing) Then
                Me.PartGroupsSubGroupsVehicleCOperationCompleted = AddressOf Me.OnPartGroupsSubGroupsVehicleCOperationCompleted
            End If
            ' Naming PartGroupsVehicleC here by mistake would compile and run, but would call the
            ' other operation.
            Me.InvokeAsync("PartGroupsSubGroupsVehicleC", New Object() {UserId, AuthCode, VehicleID, CallingIP, UserCookie, UserAccount}, Me.PartGroupsSubGroupsVehicleCOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartGroupsSubGroupsVehicleCOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartGroupsSubGroupsVehicleCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartGroupsSubGroupsVehicleCCompleted(Me, New PartGroupsSubGroupsVehicleCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same two arguments as PartGroupsSubset. The action string alone decides which operation
        ''' the service runs.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartGroups", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartGroups(ByVal UserId As Integer, ByVal AuthCode As String) As System.Data.DataSet
            ' Two entries, UserId then AuthCode.
            Dim results() As Object = Me.Invoke("PartGroups", New Object() {UserId, AuthCode})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartGroupsAsync(ByVal UserId As Integer, ByVal AuthCode As String)
            Me.PartGroupsAsync(UserId, AuthCode, Nothing)
        End Sub
        
        Public Overloads Sub PartGroupsAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal userState As Object)
            If (Me.PartGroupsOperationCompleted Is Nothing) Then
                Me.PartGroupsOperationCompleted = AddressOf Me.OnPartGroupsOperationCompleted
            End If
            ' The same two values as the blocking call. The callback is the one cached for
            ' PartGroups.
            Me.InvokeAsync("PartGroups", New Object() {UserId, AuthCode}, Me.PartGroupsOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartGroupsOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartGroupsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartGroupsCompleted(Me, New PartGroupsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same five-parameter list as PartGroupsSubsetC and PartGroupsSubGroupsC.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartGroupsC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartGroupsC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Five entries: credentials at 0 and 1, then CallingIP, UserCookie and UserAccount at
            ' 2 to 4.
            Dim results() As Object = Me.Invoke("PartGroupsC", New Object() {UserId, AuthCode, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartGroupsCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.PartGroupsCAsync(UserId, AuthCode, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub PartGroupsCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.PartGroupsCOperationCompleted Is Nothing) Then
                Me.PartGroupsCOperationCompleted = AddressOf Me.OnPartGroupsCOperationCompleted
            End If
            ' The same five entries as PartGroupsC.
            Me.InvokeAsync("PartGroupsC", New Object() {UserId, AuthCode, CallingIP, UserCookie, UserAccount}, Me.PartGroupsCOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartGroupsCOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartGroupsCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartGroupsCCompleted(Me, New PartGroupsCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' A third operation with the same five parameters as PartGroupsC, distinguished only by
        ''' its action string.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartGroupsSubGroupsC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartGroupsSubGroupsC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Five entries in the same order as PartGroupsC's.
            Dim results() As Object = Me.Invoke("PartGroupsSubGroupsC", New Object() {UserId, AuthCode, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartGroupsSubGroupsCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.PartGroupsSubGroupsCAsync(UserId, AuthCode, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub PartGroupsSubGroupsCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.PartGroupsSubGroupsCOperationCompleted Is Nothing) Then
                Me.PartGroupsSubGroupsCOperationCompleted = AddressOf Me.OnPartGroupsSubGroupsCOperationCompleted
            End If
            ' The same five entries as the blocking call.
            Me.InvokeAsync("PartGroupsSubGroupsC", New Object() {UserId, AuthCode, CallingIP, UserCookie, UserAccount}, Me.PartGroupsSubGroupsCOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartGroupsSubGroupsCOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartGroupsSubGroupsCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartGroupsSubGroupsCCompleted(Me, New PartGroupsSubGroupsCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' PG is sent as an Integer, the third element after the credentials.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/SubGroups", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SubGroups(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PG As Integer) As System.Data.DataSet
            ' Three entries, with PG at index 2.
            Dim results() As Object = Me.Invoke("SubGroups", New Object() {UserId, AuthCode, PG})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub SubGroupsAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PG As Integer)
            ' Adds Nothing as userState to the three arguments.
            Me.SubGroupsAsync(UserId, AuthCode, PG, Nothing)
        End Sub
        
        Public Overloads Sub SubGroupsAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PG As Integer, ByVal userState As Object)
            If (Me.SubGroupsOperationCompleted Is Nothing) Then
                Me.SubGroupsOperationCompleted = AddressOf Me.OnSubGroupsOperationCompleted
            End If
            ' The same three entries as SubGroups.
            Me.InvokeAsync("SubGroups", New Object() {UserId, AuthCode, PG}, Me.SubGroupsOperationCompleted, userState)
        End Sub
        
        Private Sub OnSubGroupsOperationCompleted(ByVal arg As Object)
            If (Not (Me.SubGroupsCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SubGroupsCompleted(Me, New SubGroupsCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Among the C variants, only SubGroupsC takes a fourth extra argument, CallingMethod,
        ''' which comes last.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/SubGroupsC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function SubGroupsC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PG As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal CallingMethod As String) As System.Data.DataSet
            ' Seven entries: UserId, AuthCode, PG, then CallingIP, UserCookie, UserAccount and
            ' CallingMethod at index 6. Four Strings sit side by side at indices 3 to 6, so any
            ' swap among them still compiles.
            Dim results() As Object = Me.Invoke("SubGroupsC", New Object() {UserId, AuthCode, PG, CallingIP, UserCookie, UserAccount, CallingMethod})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub SubGroupsCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PG As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal CallingMethod As String)
            ' Adds Nothing as userState after CallingMethod.
            Me.SubGroupsCAsync(UserId, AuthCode, PG, CallingIP, UserCookie, UserAccount, CallingMethod, Nothing)
        End Sub
        
        Public Overloads Sub SubGroupsCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PG As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal CallingMethod As String, ByVal userState As Object)
            If (Me.SubGroupsCOperationCompleted Is Nothing) Then
                Me.SubGroupsCOperationCompleted = AddressOf Me.OnSubGroupsCOperationCompleted
            End If
            ' The same seven entries as SubGroupsC, with CallingMethod last.
            Me.InvokeAsync("SubGroupsC", New Object() {UserId, AuthCode, PG, CallingIP, UserCookie, UserAccount, CallingMethod}, Me.SubGroupsCOperationCompleted, userState)
        End Sub
        
        Private Sub OnSubGroupsCOperationCompleted(ByVal arg As Object)
            If (Not (Me.SubGroupsCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent SubGroupsCCompleted(Me, New SubGroupsCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' PartsList and PartsListA take identical arguments and differ only in the operation
        ''' invoked. PartsListB adds CallingIP, and PartsListC adds CallingIP, UserCookie and
        ''' UserAccount in that order.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartsList", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartsList(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer) As System.Data.DataSet
            ' Six entries. VehicleID, PartGroup, SubGroup and Layout are all Integers at indices 2
            ' to 5, so a swap among them compiles and sends each value under the wrong element
            ' name.
            Dim results() As Object = Me.Invoke("PartsList", New Object() {UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartsListAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer)
            ' Adds Nothing as userState to the six arguments.
            Me.PartsListAsync(UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout, Nothing)
        End Sub
        
        Public Overloads Sub PartsListAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer, ByVal userState As Object)
            If (Me.PartsListOperationCompleted Is Nothing) Then
                Me.PartsListOperationCompleted = AddressOf Me.OnPartsListOperationCompleted
            End If
            ' The same six entries as PartsList.
            Me.InvokeAsync("PartsList", New Object() {UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout}, Me.PartsListOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartsListOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartsListCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartsListCompleted(Me, New PartsListCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same six parameters as PartsList. Only the action string and the operation name differ.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartsListA", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartsListA(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer) As System.Data.DataSet
            ' An array identical to PartsList's. Only the name string picks PartsListA.
            Dim results() As Object = Me.Invoke("PartsListA", New Object() {UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartsListAAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer)
            Me.PartsListAAsync(UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout, Nothing)
        End Sub
        
        Public Overloads Sub PartsListAAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer, ByVal userState As Object)
            If (Me.PartsListAOperationCompleted Is Nothing) Then
                Me.PartsListAOperationCompleted = AddressOf Me.OnPartsListAOperationCompleted
            End If
            ' The same six entries as the blocking PartsListA.
            Me.InvokeAsync("PartsListA", New Object() {UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout}, Me.PartsListAOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartsListAOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartsListACompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartsListACompleted(Me, New PartsListACompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Appends CallingIP as a seventh value after Layout.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartsListB", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartsListB(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer, ByVal CallingIP As String) As System.Data.DataSet
            ' Seven entries, with CallingIP at index 6.
            Dim results() As Object = Me.Invoke("PartsListB", New Object() {UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout, CallingIP})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartsListBAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer, ByVal CallingIP As String)
            Me.PartsListBAsync(UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout, CallingIP, Nothing)
        End Sub
        
        Public Overloads Sub PartsListBAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer, ByVal CallingIP As String, ByVal userState As Object)
            If (Me.PartsListBOperationCompleted Is Nothing) Then
                Me.PartsListBOperationCompleted = AddressOf Me.OnPartsListBOperationCompleted
            End If
            ' The same seven entries as PartsListB.
            Me.InvokeAsync("PartsListB", New Object() {UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout, CallingIP}, Me.PartsListBOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartsListBOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartsListBCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartsListBCompleted(Me, New PartsListBCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Nine parameters, the most in the PartsList family.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartsListC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartsListC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Nine entries: the six core values, then CallingIP, UserCookie and UserAccount at
            ' indices 6 to 8.
            Dim results() As Object = Me.Invoke("PartsListC", New Object() {UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartsListCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            ' Adds Nothing as userState after UserAccount.
            Me.PartsListCAsync(UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub PartsListCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartGroup As Integer, ByVal SubGroup As Integer, ByVal Layout As Integer, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.PartsListCOperationCompleted Is Nothing) Then
                Me.PartsListCOperationCompleted = AddressOf Me.OnPartsListCOperationCompleted
            End If
            ' The same nine entries as PartsListC.
            Me.InvokeAsync("PartsListC", New Object() {UserId, AuthCode, VehicleID, PartGroup, SubGroup, Layout, CallingIP, UserCookie, UserAccount}, Me.PartsListCOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartsListCOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartsListCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartsListCCompleted(Me, New PartsListCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' PartListingInfo sends both PartId as an Integer and SKU as a String, followed by the
        ''' three caller arguments.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/PartListingInfo", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function PartListingInfo(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartId As Integer, ByVal SKU As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Eight entries: VehicleID at 2, PartId at 3 as an Integer, SKU at 4 as a String, then
            ' the three caller Strings at 5 to 7.
            Dim results() As Object = Me.Invoke("PartListingInfo", New Object() {UserId, AuthCode, VehicleID, PartId, SKU, CallingIP, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub PartListingInfoAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartId As Integer, ByVal SKU As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String)
            ' Adds Nothing as userState to the eight arguments.
            Me.PartListingInfoAsync(UserId, AuthCode, VehicleID, PartId, SKU, CallingIP, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub PartListingInfoAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VehicleID As Integer, ByVal PartId As Integer, ByVal SKU As String, ByVal CallingIP As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.PartListingInfoOperationCompleted Is Nothing) Then
                Me.PartListingInfoOperationCompleted = AddressOf Me.OnPartListingInfoOperationCompleted
            End If
            ' The same eight entries as PartListingInfo.
            Me.InvokeAsync("PartListingInfo", New Object() {UserId, AuthCode, VehicleID, PartId, SKU, CallingIP, UserCookie, UserAccount}, Me.PartListingInfoOperationCompleted, userState)
        End Sub
        
        Private Sub OnPartListingInfoOperationCompleted(ByVal arg As Object)
            If (Not (Me.PartListingInfoCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent PartListingInfoCompleted(Me, New PartListingInfoCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This takes sixteen positional arguments, eight of them Boolean. Swapping two Boolean
        ''' values in the array still compiles and runs, but each value is sent under the other's
        ''' element name. Year is passed as a String, not a number.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleQuery", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleQuery(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean) As System.Data.DataSet
            ' Sixteen entries. Of the eight leading values, only UserId is not a String. The eight
            ' Booleans AU, NZ, PA, LC, MC, HC, ChassisCheck and SeriesCheck follow at indices 8 to
            ' 15.
            Dim results() As Object = Me.Invoke("VehicleQuery", New Object() {UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub VehicleQueryAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean)
            ' Forwards all sixteen values and adds Nothing as userState.
            Me.VehicleQueryAsync(UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck, Nothing)
        End Sub
        
        Public Overloads Sub VehicleQueryAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal userState As Object)
            If (Me.VehicleQueryOperationCompleted Is Nothing) Then
                Me.VehicleQueryOperationCompleted = AddressOf Me.OnVehicleQueryOperationCompleted
            End If
            ' The same sixteen entries as VehicleQuery, in the same order.
            Me.InvokeAsync("VehicleQuery", New Object() {UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck}, Me.VehicleQueryOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleQueryOperationCompleted(ByVal arg As Object)
            If (Not (Me.VehicleQueryCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VehicleQueryCompleted(Me, New VehicleQueryCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This has the same arguments as VehicleQuery plus UseFiller at the end. VehicleQueryB
        ''' then appends CallingIp after UseFiller.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleQueryA", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleQueryA(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean) As System.Data.DataSet
            ' Seventeen entries, with UseFiller as the Boolean at index 16.
            Dim results() As Object = Me.Invoke("VehicleQueryA", New Object() {UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub VehicleQueryAAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean)
            ' Forwards the seventeen values and adds Nothing as userState.
            Me.VehicleQueryAAsync(UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller, Nothing)
        End Sub
        
        Public Overloads Sub VehicleQueryAAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean, ByVal userState As Object)
            If (Me.VehicleQueryAOperationCompleted Is Nothing) Then
                Me.VehicleQueryAOperationCompleted = AddressOf Me.OnVehicleQueryAOperationCompleted
            End If
            ' The same seventeen entries as VehicleQueryA.
            Me.InvokeAsync("VehicleQueryA", New Object() {UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller}, Me.VehicleQueryAOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleQueryAOperationCompleted(ByVal arg As Object)
            If (Not (Me.VehicleQueryACompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VehicleQueryACompleted(Me, New VehicleQueryACompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Eighteen parameters. CallingIp here has a lower-case p, unlike the CallingIP of
        ''' VehicleInfoC and the PartsList family, and each spelling names its own element.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleQueryB", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleQueryB(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean, ByVal CallingIp As String) As System.Data.DataSet
            ' Eighteen entries, with CallingIp last at index 17.
            Dim results() As Object = Me.Invoke("VehicleQueryB", New Object() {UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller, CallingIp})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub VehicleQueryBAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean, ByVal CallingIp As String)
            Me.VehicleQueryBAsync(UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller, CallingIp, Nothing)
        End Sub
        
        Public Overloads Sub VehicleQueryBAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean, ByVal CallingIp As String, ByVal userState As Object)
            If (Me.VehicleQueryBOperationCompleted Is Nothing) Then
                Me.VehicleQueryBOperationCompleted = AddressOf Me.OnVehicleQueryBOperationCompleted
            End If
            ' The same eighteen entries as VehicleQueryB.
            Me.InvokeAsync("VehicleQueryB", New Object() {UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller, CallingIp}, Me.VehicleQueryBOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleQueryBOperationCompleted(ByVal arg As Object)
            If (Not (Me.VehicleQueryBCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VehicleQueryBCompleted(Me, New VehicleQueryBCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' JD and US sit between NZ and PA. From PA onward the positions therefore differ by two
        ''' from VehicleQuery, VehicleQueryA and VehicleQueryB, and arguments cannot be copied
        ''' across these methods by position.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/VehicleQueryC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function VehicleQueryC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal JD As Boolean, ByVal US As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Twenty-two entries. PA sits at index 12 here against 10 in VehicleQuery; UseFiller
            ' is at 18, and CallingIp, UserCookie and UserAccount are at 19 to 21.
            Dim results() As Object = Me.Invoke("VehicleQueryC", New Object() {UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, JD, US, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller, CallingIp, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub VehicleQueryCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal JD As Boolean, ByVal US As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String)
            ' Forwards all twenty-two values and adds Nothing as userState.
            Me.VehicleQueryCAsync(UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, JD, US, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller, CallingIp, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub VehicleQueryCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal ReturnField As String, ByVal make As String, ByVal Model As String, ByVal Year As String, ByVal SeriesChassis As String, ByVal Engine As String, ByVal AU As Boolean, ByVal NZ As Boolean, ByVal JD As Boolean, ByVal US As Boolean, ByVal PA As Boolean, ByVal LC As Boolean, ByVal MC As Boolean, ByVal HC As Boolean, ByVal ChassisCheck As Boolean, ByVal SeriesCheck As Boolean, ByVal UseFiller As Boolean, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.VehicleQueryCOperationCompleted Is Nothing) Then
                Me.VehicleQueryCOperationCompleted = AddressOf Me.OnVehicleQueryCOperationCompleted
            End If
            ' The same twenty-two entries as VehicleQueryC, with JD and US at indices 10 and 11.
            Me.InvokeAsync("VehicleQueryC", New Object() {UserId, AuthCode, ReturnField, make, Model, Year, SeriesChassis, Engine, AU, NZ, JD, US, PA, LC, MC, HC, ChassisCheck, SeriesCheck, UseFiller, CallingIp, UserCookie, UserAccount}, Me.VehicleQueryCOperationCompleted, userState)
        End Sub
        
        Private Sub OnVehicleQueryCOperationCompleted(ByVal arg As Object)
            If (Not (Me.VehicleQueryCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent VehicleQueryCCompleted(Me, New VehicleQueryCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' AdminA and AdvancedC both send Init, SC and CL in that order. AdminA puts Sig before
        ''' them, and AdvancedC adds the three caller arguments after them. SC and CL are sent as
        ''' arrays of elements.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/AdminA", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AdminA(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Sig As String, ByVal Init As Integer, ByVal SC() As String, ByVal CL() As Boolean) As System.Data.DataSet
            ' Six entries. SC goes at index 4 and CL at index 5 as whole arrays, each written as a
            ' wrapper element with one child per item. This code does not compare their lengths.
            Dim results() As Object = Me.Invoke("AdminA", New Object() {UserId, AuthCode, Sig, Init, SC, CL})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub AdminAAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Sig As String, ByVal Init As Integer, ByVal SC() As String, ByVal CL() As Boolean)
            ' Passes the two arrays by reference, as the same objects, and adds Nothing as
            ' userState.
            Me.AdminAAsync(UserId, AuthCode, Sig, Init, SC, CL, Nothing)
        End Sub
        
        Public Overloads Sub AdminAAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Sig As String, ByVal Init As Integer, ByVal SC() As String, ByVal CL() As Boolean, ByVal userState As Object)
            If (Me.AdminAOperationCompleted Is Nothing) Then
                Me.AdminAOperationCompleted = AddressOf Me.OnAdminAOperationCompleted
            End If
            ' The arrays are serialized when the request is written, so the caller should leave
            ' them unchanged while the call is running.
            Me.InvokeAsync("AdminA", New Object() {UserId, AuthCode, Sig, Init, SC, CL}, Me.AdminAOperationCompleted, userState)
        End Sub
        
        Private Sub OnAdminAOperationCompleted(ByVal arg As Object)
            If (Not (Me.AdminACompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AdminACompleted(Me, New AdminACompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This is the only operation that sends no UserId or AuthCode. It takes only Make and
        ''' Model.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/AdvancedCTest", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AdvancedCTest(ByVal Make As String, ByVal Model As String) As System.Data.DataSet
            ' Two entries, Make then Model. Make is capitalized here while VehicleQuery's
            ' parameter is make, and the two spellings name different elements.
            Dim results() As Object = Me.Invoke("AdvancedCTest", New Object() {Make, Model})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub AdvancedCTestAsync(ByVal Make As String, ByVal Model As String)
            ' Adds Nothing as userState to Make and Model.
            Me.AdvancedCTestAsync(Make, Model, Nothing)
        End Sub
        
        Public Overloads Sub AdvancedCTestAsync(ByVal Make As String, ByVal Model As String, ByVal userState As Object)
            If (Me.AdvancedCTestOperationCompleted Is Nothing) Then
                Me.AdvancedCTestOperationCompleted = AddressOf Me.OnAdvancedCTestOperationCompleted
            End If
            ' The same two entries as AdvancedCTest, again with no credentials.
            Me.InvokeAsync("AdvancedCTest", New Object() {Make, Model}, Me.AdvancedCTestOperationCompleted, userState)
        End Sub
        
        Private Sub OnAdvancedCTestOperationCompleted(ByVal arg As Object)
            If (Not (Me.AdvancedCTestCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AdvancedCTestCompleted(Me, New AdvancedCTestCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Shares Init, SC and CL with AdminA but has no Sig.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/AdvancedC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AdvancedC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Init As Integer, ByVal SC() As String, ByVal CL() As Boolean, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Eight entries: credentials at 0 and 1, Init at 2, SC at 3, CL at 4, then CallingIp,
            ' UserCookie and UserAccount at 5 to 7.
            Dim results() As Object = Me.Invoke("AdvancedC", New Object() {UserId, AuthCode, Init, SC, CL, CallingIp, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub AdvancedCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Init As Integer, ByVal SC() As String, ByVal CL() As Boolean, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.AdvancedCAsync(UserId, AuthCode, Init, SC, CL, CallingIp, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub AdvancedCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Init As Integer, ByVal SC() As String, ByVal CL() As Boolean, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.AdvancedCOperationCompleted Is Nothing) Then
                Me.AdvancedCOperationCompleted = AddressOf Me.OnAdvancedCOperationCompleted
            End If
            ' The same eight entries as AdvancedC, with both arrays sent as given.
            Me.InvokeAsync("AdvancedC", New Object() {UserId, AuthCode, Init, SC, CL, CallingIp, UserCookie, UserAccount}, Me.AdvancedCOperationCompleted, userState)
        End Sub
        
        Private Sub OnAdvancedCOperationCompleted(ByVal arg As Object)
            If (Not (Me.AdvancedCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AdvancedCCompleted(Me, New AdvancedCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Sig comes right after AuthCode, as in AdminA. Both methods take Sig as a String.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/AdminV", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AdminV(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Sig As String, ByVal VS As String) As System.Data.DataSet
            ' Four entries: Sig at index 2 and VS at index 3. Both are Strings, so a swap
            ' compiles.
            Dim results() As Object = Me.Invoke("AdminV", New Object() {UserId, AuthCode, Sig, VS})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub AdminVAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Sig As String, ByVal VS As String)
            Me.AdminVAsync(UserId, AuthCode, Sig, VS, Nothing)
        End Sub
        
        Public Overloads Sub AdminVAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal Sig As String, ByVal VS As String, ByVal userState As Object)
            If (Me.AdminVOperationCompleted Is Nothing) Then
                Me.AdminVOperationCompleted = AddressOf Me.OnAdminVOperationCompleted
            End If
            ' The same four entries as AdminV.
            Me.InvokeAsync("AdminV", New Object() {UserId, AuthCode, Sig, VS}, Me.AdminVOperationCompleted, userState)
        End Sub
        
        Private Sub OnAdminVOperationCompleted(ByVal arg As Object)
            If (Not (Me.AdminVCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AdminVCompleted(Me, New AdminVCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Unlike GetPartDetails, PartId here is Integer, so the element is sent as a 32-bit value.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/GetPicDim", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPicDim(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Integer) As System.Data.DataSet
            ' Three entries, with PartId boxed as an Integer at index 2.
            Dim results() As Object = Me.Invoke("GetPicDim", New Object() {UserId, AuthCode, PartId})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetPicDimAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Integer)
            Me.GetPicDimAsync(UserId, AuthCode, PartId, Nothing)
        End Sub
        
        Public Overloads Sub GetPicDimAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Integer, ByVal userState As Object)
            If (Me.GetPicDimOperationCompleted Is Nothing) Then
                Me.GetPicDimOperationCompleted = AddressOf Me.OnGetPicDimOperationCompleted
            End If
            ' The same three entries as GetPicDim.
            Me.InvokeAsync("GetPicDim", New Object() {UserId, AuthCode, PartId}, Me.GetPicDimOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPicDimOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPicDimCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPicDimCompleted(Me, New GetPicDimCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/GetPicDimC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetPicDimC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Integer, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Six entries: PartId at index 2 as an Integer, then the three caller Strings, using
            ' the lower-case-p spelling CallingIp.
            Dim results() As Object = Me.Invoke("GetPicDimC", New Object() {UserId, AuthCode, PartId, CallingIp, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetPicDimCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Integer, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String)
            Me.GetPicDimCAsync(UserId, AuthCode, PartId, CallingIp, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub GetPicDimCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal PartId As Integer, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.GetPicDimCOperationCompleted Is Nothing) Then
                Me.GetPicDimCOperationCompleted = AddressOf Me.OnGetPicDimCOperationCompleted
            End If
            ' The same six entries as GetPicDimC.
            Me.InvokeAsync("GetPicDimC", New Object() {UserId, AuthCode, PartId, CallingIp, UserCookie, UserAccount}, Me.GetPicDimCOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetPicDimCOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetPicDimCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetPicDimCCompleted(Me, New GetPicDimCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Every argument except UserId is a String. The lower-case names year, cc and engineCode
        ''' are element names and must keep their case.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/AdvancedVinC", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function AdvancedVinC(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VinString As String, ByVal Make As String, ByVal Model As String, ByVal SubModel As String, ByVal year As String, ByVal cc As String, ByVal engineCode As String, ByVal Chassis As String, ByVal Series As String, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String) As System.Data.DataSet
            ' Fourteen entries: UserId, then thirteen Strings from AuthCode to UserAccount. With
            ' so many neighbours of the same type, only the order of this array ties each value to
            ' its element name.
            Dim results() As Object = Me.Invoke("AdvancedVinC", New Object() {UserId, AuthCode, VinString, Make, Model, SubModel, year, cc, engineCode, Chassis, Series, CallingIp, UserCookie, UserAccount})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub AdvancedVinCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VinString As String, ByVal Make As String, ByVal Model As String, ByVal SubModel As String, ByVal year As String, ByVal cc As String, ByVal engineCode As String, ByVal Chassis As String, ByVal Series As String, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String)
            ' Forwards all fourteen values and adds Nothing as userState.
            Me.AdvancedVinCAsync(UserId, AuthCode, VinString, Make, Model, SubModel, year, cc, engineCode, Chassis, Series, CallingIp, UserCookie, UserAccount, Nothing)
        End Sub
        
        Public Overloads Sub AdvancedVinCAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal VinString As String, ByVal Make As String, ByVal Model As String, ByVal SubModel As String, ByVal year As String, ByVal cc As String, ByVal engineCode As String, ByVal Chassis As String, ByVal Series As String, ByVal CallingIp As String, ByVal UserCookie As String, ByVal UserAccount As String, ByVal userState As Object)
            If (Me.AdvancedVinCOperationCompleted Is Nothing) Then
                Me.AdvancedVinCOperationCompleted = AddressOf Me.OnAdvancedVinCOperationCompleted
            End If
            ' The same fourteen entries as AdvancedVinC.
            Me.InvokeAsync("AdvancedVinC", New Object() {UserId, AuthCode, VinString, Make, Model, SubModel, year, cc, engineCode, Chassis, Series, CallingIp, UserCookie, UserAccount}, Me.AdvancedVinCOperationCompleted, userState)
        End Sub
        
        Private Sub OnAdvancedVinCOperationCompleted(ByVal arg As Object)
            If (Not (Me.AdvancedVinCCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent AdvancedVinCCompleted(Me, New AdvancedVinCCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' Same two arguments as PartGroups and PartGroupsSubset. The action string alone selects
        ''' this operation.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/GetRichCategories", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetRichCategories(ByVal UserId As Integer, ByVal AuthCode As String) As System.Data.DataSet
            ' Two entries, UserId then AuthCode.
            Dim results() As Object = Me.Invoke("GetRichCategories", New Object() {UserId, AuthCode})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetRichCategoriesAsync(ByVal UserId As Integer, ByVal AuthCode As String)
            Me.GetRichCategoriesAsync(UserId, AuthCode, Nothing)
        End Sub
        
        Public Overloads Sub GetRichCategoriesAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal userState As Object)
            If (Me.GetRichCategoriesOperationCompleted Is Nothing) Then
                Me.GetRichCategoriesOperationCompleted = AddressOf Me.OnGetRichCategoriesOperationCompleted
            End If
            Me.InvokeAsync("GetRichCategories", New Object() {UserId, AuthCode}, Me.GetRichCategoriesOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetRichCategoriesOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetRichCategoriesCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetRichCategoriesCompleted(Me, New GetRichCategoriesCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' CategoryID is sent as an Integer at index 2.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/GetRichPartNumbers", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetRichPartNumbers(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CategoryID As Integer) As System.Data.DataSet
            ' Three entries, with CategoryID last.
            Dim results() As Object = Me.Invoke("GetRichPartNumbers", New Object() {UserId, AuthCode, CategoryID})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetRichPartNumbersAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CategoryID As Integer)
            Me.GetRichPartNumbersAsync(UserId, AuthCode, CategoryID, Nothing)
        End Sub
        
        Public Overloads Sub GetRichPartNumbersAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CategoryID As Integer, ByVal userState As Object)
            If (Me.GetRichPartNumbersOperationCompleted Is Nothing) Then
                Me.GetRichPartNumbersOperationCompleted = AddressOf Me.OnGetRichPartNumbersOperationCompleted
            End If
            ' The same three entries as GetRichPartNumbers.
            Me.InvokeAsync("GetRichPartNumbers", New Object() {UserId, AuthCode, CategoryID}, Me.GetRichPartNumbersOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetRichPartNumbersOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetRichPartNumbersCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetRichPartNumbersCompleted(Me, New GetRichPartNumbersCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' CategoryID and partID are both Integer, so passing them in swapped order compiles
        ''' without warning. The request would then carry each value under the other's name.
        ''' </summary>
        <System.Web.Services.Protocols.SoapDocumentMethodAttribute("http://teltenix.com.au/GetRichText", RequestNamespace:="http://teltenix.com.au/", ResponseNamespace:="http://teltenix.com.au/", Use:=System.Web.Services.Description.SoapBindingUse.Literal, ParameterStyle:=System.Web.Services.Protocols.SoapParameterStyle.Wrapped)>  _
        Public Function GetRichText(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CategoryID As Integer, ByVal partID As Integer) As System.Data.DataSet
            ' Four entries: CategoryID at index 2 and partID at index 3.
            Dim results() As Object = Me.Invoke("GetRichText", New Object() {UserId, AuthCode, CategoryID, partID})
            Return CType(results(0),System.Data.DataSet)
        End Function
        
        Public Overloads Sub GetRichTextAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CategoryID As Integer, ByVal partID As Integer)
            ' Adds Nothing as userState after partID.
            Me.GetRichTextAsync(UserId, AuthCode, CategoryID, partID, Nothing)
        End Sub
        
        Public Overloads Sub GetRichTextAsync(ByVal UserId As Integer, ByVal AuthCode As String, ByVal CategoryID As Integer, ByVal partID As Integer, ByVal userState As Object)
            If (Me.GetRichTextOperationCompleted Is Nothing) Then
                Me.GetRichTextOperationCompleted = AddressOf Me.OnGetRichTextOperationCompleted
            End If
            ' The same four entries as GetRichText, in the same order.
            Me.InvokeAsync("GetRichText", New Object() {UserId, AuthCode, CategoryID, partID}, Me.GetRichTextOperationCompleted, userState)
        End Sub
        
        Private Sub OnGetRichTextOperationCompleted(ByVal arg As Object)
            If (Not (Me.GetRichTextCompletedEvent) Is Nothing) Then
                Dim invokeArgs As System.Web.Services.Protocols.InvokeCompletedEventArgs = CType(arg,System.Web.Services.Protocols.InvokeCompletedEventArgs)
                RaiseEvent GetRichTextCompleted(Me, New GetRichTextCompletedEventArgs(invokeArgs.Results, invokeArgs.Error, invokeArgs.Cancelled, invokeArgs.UserState))
            End If
        End Sub
        
        ''' <summary>
        ''' This makes the base class's protected CancelAsync callable from outside. It finds the
        ''' running call by the userState object that was passed to its XxxAsync overload. Calls
        ''' started through the short overloads carry Nothing as userState.
        ''' </summary>
        Public Shadows Sub CancelAsync(ByVal userState As Object)
            ' This forwards the call without change. If userState matches no running call, nothing
            ' is cancelled.
            MyBase.CancelAsync(userState)
        End Sub
        
        Private Function IsLocalFileSystemWebService(ByVal url As String) As Boolean
            ' Nothing returns False before New Uri below is reached. An empty string is caught
            ' here only when it is the same instance as String.Empty, because Is compares
            ' references.
            If ((url Is Nothing)  _
                        OrElse (url Is String.Empty)) Then
                ' Treating a missing address as not local means the constructor then marks the
                ' credential choice as explicit, so later address changes leave the credentials
                ' alone.
                Return false
            End If
            ' New Uri throws UriFormatException for a relative or malformed address. A bad value
            ' in the settings can therefore surface from the constructor or from the Url setter.
            Dim wsUri As System.Uri = New System.Uri(url)
            ' The comparison is ordinal and ignores case, so LOCALHOST matches. No name resolution
            ' happens, so a machine name that points at this computer is not treated as local.
            If ((wsUri.Port >= 1024)  _
                        AndAlso (String.Compare(wsUri.Host, "localHost", System.StringComparison.OrdinalIgnoreCase) = 0)) Then
                ' Port 1024 itself counts as local, while 1023 does not.
                Return true
            End If
            ' Reached for any other host, including IP addresses and machine names, and for
            ' localhost below port 1024.
            Return false
        End Function
    End Class
    
End Namespace
