' Stand-in for the browser engine "mono-webkit" that Mono.WebBrowser.Manager loads under
' MONO_BROWSER_ENGINE=webkit. It is no renderer: Navigation.Go fetches the page with WebClient
' (which follows http_proxy), raises the load events, and Document.DocumentElement.OuterHTML
' answers the page's text as served. Every other call of the control gets an empty answer.
Imports System.Net
Imports System.Runtime.Remoting
Imports System.Runtime.Remoting.Activation
Imports System.Runtime.Remoting.Messaging
Imports System.Runtime.Remoting.Proxies
Imports System.Runtime.Remoting.Services
Imports Mono.WebBrowser
Imports Mono.WebBrowser.DOM

Namespace Mono.WebKit

    <Engine()>
    Public Class WebBrowser
        Inherits ContextBoundObject
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Public Class EngineAttribute
        Inherits ProxyAttribute

        Public Overrides Function CreateInstance(ByVal serverType As Type) As MarshalByRefObject
            Return CType(New Engine(serverType, Nothing).GetTransparentProxy(), MarshalByRefObject)
        End Function
    End Class

    ' Answers the calls made on IWebBrowser, INavigation, IDocument and IElement by their names.
    Public Class Engine
        Inherits RealProxy
        Implements IRemotingTypeInfo

        Private ReadOnly Root As Engine
        Private ReadOnly Handlers As New Dictionary(Of String, [Delegate])
        Private Page As String
        Private Url As String

        Public Sub New(ByVal type As Type, ByVal root As Engine)
            MyBase.New(type)
            Me.Root = If(root, Me)
        End Sub

        Public Property TypeName As String Implements IRemotingTypeInfo.TypeName

        Public Function CanCastTo(ByVal fromType As Type, ByVal o As Object) As Boolean Implements IRemotingTypeInfo.CanCastTo
            Return fromType.IsInterface
        End Function

        Public Overrides Function Invoke(ByVal msg As IMessage) As IMessage
            If TypeOf msg Is IConstructionCallMessage Then
                Return EnterpriseServicesHelper.CreateConstructionReturnMessage(CType(msg, IConstructionCallMessage), CType(GetTransparentProxy(), MarshalByRefObject))
            End If
            Dim c = CType(msg, IMethodCallMessage)
            Dim result As Object = Nothing
            Select Case c.MethodName
                ' Load always reports success without starting any engine.
                Case "Load"
                    result = True
                Case "get_Navigation"
                    result = New Engine(GetType(INavigation), Root).GetTransparentProxy()
                Case "get_Document"
                    result = New Engine(GetType(IDocument), Root).GetTransparentProxy()
                Case "get_DocumentElement"
                    result = New Engine(GetType(IElement), Root).GetTransparentProxy()
                Case "get_OuterHTML"
                    result = Root.Page
                Case "get_Url"
                    result = Root.Url
                Case "Go"
                    If c.ArgCount = 1 AndAlso TypeOf c.GetArg(0) Is String Then Root.Go(CStr(c.GetArg(0)))
                Case Else
                    If c.MethodName.StartsWith("add_") Then
                        Root.Handlers(c.MethodName.Substring(4)) = [Delegate].Combine(Root.Handler(c.MethodName.Substring(4)), CType(c.GetArg(0), [Delegate]))
                    ElseIf c.MethodName.StartsWith("remove_") Then
                        Root.Handlers(c.MethodName.Substring(7)) = [Delegate].Remove(Root.Handler(c.MethodName.Substring(7)), CType(c.GetArg(0), [Delegate]))
                    Else
                        Dim returnType = CType(c.MethodBase, Reflection.MethodInfo).ReturnType
                        If returnType.IsValueType AndAlso returnType IsNot GetType(Void) Then result = Activator.CreateInstance(returnType)
                    End If
            End Select
            Return New ReturnMessage(result, Nothing, 0, c.LogicalCallContext, c)
        End Function

        Private Function Handler(ByVal name As String) As [Delegate]
            Dim d As [Delegate] = Nothing
            Handlers.TryGetValue(name, d)
            Return d
        End Function

        Private Sub Raise(ByVal name As String, ByVal e As EventArgs)
            Dim d = Handler(name)
            If d IsNot Nothing Then d.DynamicInvoke(GetTransparentProxy(), e)
        End Sub

        ''' <summary>
        ''' Loads synchronously on the caller's thread: LoadStarted, the download, LoadCommited and
        ''' LoadFinished all happen before Go returns, whereas a real engine loads in the background
        ''' and reports through these events later. A failed download leaves Page and Url as they
        ''' were and raises neither LoadCommited nor LoadFinished.
        ''' </summary>
        Private Sub Go(ByVal address As String)
            Raise("LoadStarted", New LoadStartedEventArgs(address, ""))
            Using client As New WebClient()
                Page = client.DownloadString(address)
            End Using
            Url = address
            Raise("LoadCommited", New LoadCommitedEventArgs(address))
            Raise("LoadFinished", New LoadFinishedEventArgs(address))
        End Sub
    End Class
End Namespace
