Imports System.Windows.Forms.AxHost
Imports System.Windows.Forms
Imports Zenvitor.CommUtilities.Logger
Imports System.Security.Permissions
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json

Namespace Zenvitor.CommUtilities.Passport
    ''' <summary>
    ''' see https://support.microsoft.com/en-us/kb/309640
    ''' </summary>
    <PermissionSet(SecurityAction.Demand, Name:="FullTrust")>
    <ComVisible(True)>
    Public Class XWebBrowser
        Inherits WebBrowser
        Public Delegate Function XBrowserCallback(ByVal action As String, ByVal jobject As Newtonsoft.Json.Linq.JObject) As Object
        Public Property Callback As XBrowserCallback
        Public Property ContainerForm As Form
        Private cookie As ConnectionPointCookie
        Private helper As WebBrowser2EventHelper
        Public Sub New(ByVal callback As XBrowserCallback, ByVal container As Form)
            MyBase.New()
            Me.Callback = Nothing
            Me.ContainerForm = container
            AllowWebBrowserDrop = False
            WebBrowserShortcutsEnabled = True
            ScrollBarsEnabled = True
            ' Making this control the scripting object exposes its public members, such as
            ' InvokeApp, to page script as window.external; the class-level ComVisible attribute
            ' is what allows that.
            ObjectForScripting = Me
            Utils.EnableInternetExplorerActiveScripting()
            ScriptErrorsSuppressed = True
            IsWebBrowserContextMenuEnabled = False
            Me.Dock = DockStyle.Fill
            Me.BackColor = Color.White
            Me.Callback = callback
            ' On a failed navigation, the page is replaced with an embedded error-page template
            ' whose placeholders are filled in from the failure's status code.
            AddHandler NavigateError,
                Sub(ss As Object, ee As WebBrowserNavigateErrorEventArgs)
                    Dim message As String = Utils.GetStringFromStream(Utils.GetResource("Passport.error_page.html", Nothing))
                    message = message.Replace("{0}", "{0}100130147928325")
                    message = message.Replace("{1}", String.Format("{1}100130147928325", ee.StatusCode, CType(ee.StatusCode, ErrorStatusCodes).ToString))
                    ss.DocumentText = message
                End Sub
        End Sub

        Public Sub New()
            Me.New(Nothing, Nothing)
        End Sub

        ''' <summary>
        ''' Sends a message to the page's ReceiveMessageCallback script function: strings go as they
        ''' are, and any other object is first serialized to JSON.
        ''' </summary>
        Public Function InvokeScript(obj As Object) As Object
            Try
                Dim argument As Object = obj
                If Not TypeOf obj Is String Then
                    argument = JsonConvert.SerializeObject(obj)
                End If
                ' Without a created window handle, the message is silently dropped. BeginInvoke
                ' runs the call later on the UI thread and returns at once, so the script's return
                ' value is discarded and this method always returns an empty string.
                If Me.IsHandleCreated Then
                    Me.BeginInvoke(Function()
                                       If Me.Document IsNot Nothing Then
                                           Return Me.Document.InvokeScript("ReceiveMessageCallback", New String() {CStr(argument)})
                                       End If
                                       Return String.Empty
                                   End Function)
                End If
            Catch ex As Exception
                Logger.e(ex)
            End Try
            Return String.Empty
        End Function

        ''' <summary>
        ''' Entry point called by page script. It turns the payload into a JObject and hands it to
        ''' the host's Callback. Null, empty or unparseable text all become an empty JObject: obj
        ''' "abc" fails JObject.Parse and the callback still runs with {}.
        ''' </summary>
        Public Function InvokeApp(ByVal action As String, ByVal obj As String) As String
            Try
                If (Callback Is Nothing) Then Return String.Empty
                Dim jobject As Object = Nothing
                Try
                    jobject = If(String.IsNullOrEmpty(obj), New Newtonsoft.Json.Linq.JObject(), Newtonsoft.Json.Linq.JObject.Parse(obj))
                Catch ex As Exception
                    jobject = New Newtonsoft.Json.Linq.JObject()
                End Try
                ' The Callback returns Object, which is converted to String on return; any
                ' exception from the callback is logged and yields an empty string.
                InvokeApp = Callback(action, jobject)
                Exit Function
            Catch ex As Exception
                Logger.e(ex)
            End Try
            InvokeApp = String.Empty
        End Function

        <PermissionSet(SecurityAction.LinkDemand, Name:="FullTrust")>
        Protected Overrides Sub CreateSink()
            MyBase.CreateSink()
            helper = New WebBrowser2EventHelper(Me)
            cookie = New ConnectionPointCookie(Me.ActiveXInstance, helper, GetType(DWebBrowserEvents2))
        End Sub

        <PermissionSet(SecurityAction.LinkDemand, Name:="FullTrust")>
        Protected Overrides Sub DetachSink()
            If (Not cookie Is Nothing) Then
                cookie.Disconnect()
                cookie = Nothing
            End If
            MyBase.DetachSink()
        End Sub

        ''' <summary>
        ''' COM event sink that receives raw DWebBrowserEvents2 calls and forwards them to the
        ''' owning browser.
        ''' </summary>
        Private Class WebBrowser2EventHelper
            Inherits StandardOleMarshalObject
            Implements DWebBrowserEvents2

            Private parent As XWebBrowser

            Public Sub New(ByVal parent As XWebBrowser)
                Me.parent = parent
            End Sub

            Public Sub NavigateError(ByVal pDisp As Object, ByRef URL As Object, ByRef frame As Object,
                                     ByRef statusCode As Object, ByRef cancel As Boolean) Implements DWebBrowserEvents2.NavigateError
                ' The COM variants are converted to typed values with CStr and CInt before
                ' building the event arguments.
                parent.OnNavigateError(New WebBrowserNavigateErrorEventArgs(CStr(URL), CStr(frame), CInt(statusCode), cancel))
            End Sub

        End Class

        Public Event NavigateError As WebBrowserNavigateErrorEventHandler

        ''' <summary>
        ''' Logs the status code with its ErrorStatusCodes name, then raises NavigateError to
        ''' subscribers, including the constructor's error-page handler.
        ''' </summary>
        Protected Overridable Sub OnNavigateError(ByVal e As WebBrowserNavigateErrorEventArgs)
            Logger.e(String.Format("OnNavigateError {0}:{1}", e.StatusCode, CType(e.StatusCode, ErrorStatusCodes).ToString))
            RaiseEvent NavigateError(Me, e)
        End Sub

    End Class
End Namespace
