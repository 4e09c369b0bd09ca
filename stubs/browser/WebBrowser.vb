' Stand-in for the browser engine (the assembly mono-webkit that Mono's WebBrowser loads when
' MONO_BROWSER_ENGINE=webkit). It renders nothing. It loads each page when asked, at once (asked
' from another thread, on the control's thread; http with a GET, fetched while the window's thread
' goes on with its messages: Mono's WebBrowser hands on no POST data; local files, backslashes
' allowed; about:blank; a load that a later one overtook is dropped), loads it again on Reload,
' gives the document its URL, domain and text, and raises the load events: LoadStarted (Navigating)
' before the fetch; Mono's WebBrowser only has a Document once the load has finished, so
' LoadFinished (DocumentCompleted) is raised before LoadCommited (Navigated). A page that can't be
' loaded gives an error page under res://, as the Windows engine does.
' Every navigation and every InvokeScript is printed on standard output. Standard input is the page
' console: a line window.external.NAME(arguments) calls NAME on the ObjectForScripting, on the
' window's thread, by late binding, and prints what it returns or throws.
Namespace Mono.WebKit
    Friend Class Engine
        Inherits RealProxy
        Implements System.Runtime.Remoting.IRemotingTypeInfo

        Private Shared ReadOnly instances As New List(Of System.Windows.Forms.WebBrowser)
        Private Shared consoleStarted As Boolean
        Private control As System.Windows.Forms.WebBrowser
        Private pageUrl As String = "about:blank"
        Private pageText As String = ""
        Private navigations As Integer

        Private ReadOnly handlers As New Dictionary(Of String, [Delegate])

        Sub New(serverType As Type)
            MyBase.New(serverType)
        End Sub

        Public Property TypeName As String Implements System.Runtime.Remoting.IRemotingTypeInfo.TypeName

        Public Function CanCastTo(fromType As Type, o As Object) As Boolean Implements System.Runtime.Remoting.IRemotingTypeInfo.CanCastTo
            Return fromType.Namespace.StartsWith("Mono.WebBrowser")
        End Function

        Public Overrides Function Invoke(msg As IMessage) As IMessage
            If TypeOf msg Is System.Runtime.Remoting.Activation.IConstructionCallMessage Then
                ' the context-bound class's own constructor, run through the proxy: nothing to do
                Return System.Runtime.Remoting.Services.EnterpriseServicesHelper.CreateConstructionReturnMessage(CType(msg, System.Runtime.Remoting.Activation.IConstructionCallMessage), CType(GetTransparentProxy(), MarshalByRefObject))
            End If
            Dim message As IMethodCallMessage = CType(msg, IMethodCallMessage)
            Dim result As Object = Answer(message.MethodName, message.InArgs)
            Dim returnType As Type = CType(message.MethodBase, Reflection.MethodInfo).ReturnType
            If result Is Nothing AndAlso returnType Is GetType(String) Then result = ""
            If result Is Nothing AndAlso returnType.IsValueType AndAlso returnType IsNot GetType(Void) Then result = Activator.CreateInstance(returnType)
            Return New ReturnMessage(result, Nothing, 0, message.LogicalCallContext, message)
        End Function

        Private Sub RaiseEngineEvent(name As String, args As EventArgs)
            Dim handler As [Delegate] = Nothing
            SyncLock handlers
                handlers.TryGetValue(name, handler)
            End SyncLock
            If handler IsNot Nothing Then handler.DynamicInvoke(GetTransparentProxy(), args)
        End Sub

        Private Function Load(handle As IntPtr) As Boolean
            control = TryCast(System.Windows.Forms.Control.FromHandle(handle), System.Windows.Forms.WebBrowser)
            ' Mono's WebBrowser would shut the engine down from the finalizer thread, where the
            ' engine's proxy can't be called; a control that is disposed shuts it down itself.
            If control IsNot Nothing Then GC.SuppressFinalize(control)
            SyncLock instances
                If control IsNot Nothing Then instances.Add(control)
                If Not consoleStarted Then
                    consoleStarted = True
                    Dim reader As New Threading.Thread(AddressOf PageConsole)
                    reader.IsBackground = True
                    reader.Start()
                End If
            End SyncLock
            Return True
        End Function

        Private Sub Go(url As String)
            If url = "" Then url = "about:blank"
            Out("navigate: " + url)
            Dim navigation As Integer = Threading.Interlocked.Increment(navigations)
            If control IsNot Nothing AndAlso (control.Parent Is Nothing OrElse control.InvokeRequired) Then
                ' a control still being made (its designer sets Url): the load waits for the window;
                ' asked from another thread: on the control's thread, as the Windows engine (a COM
                ' object of the window's thread) does. Either is dropped when a later navigation came.
                control.BeginInvoke(New Action(Sub() If navigation = navigations Then LoadPage(url, navigation)))
            Else
                ' at once, as Mono's WebBrowser has no Document from Navigate until the load has finished
                LoadPage(url, navigation)
            End If
        End Sub

        Private Sub LoadPage(url As String, navigation As Integer)
            ' Navigating before the page is fetched, as with the Windows engine
            RaiseEngineEvent("LoadStarted", New Global.Mono.WebBrowser.LoadStartedEventArgs(url, ""))
            Dim text As String
            Try
                Dim uri As New Uri(url)
                If uri.IsFile Then
                    text = IO.File.ReadAllText(Regex.Replace(Uri.UnescapeDataString(uri.AbsolutePath), "\?.*$", ""))
                ElseIf uri.Scheme = "about" Then
                    text = ""
                Else
                    ' fetched while the window's thread goes on with its messages, as with the
                    ' Windows engine
                    Using client As New Net.WebClient()
                        Dim fetch As Threading.Tasks.Task(Of String) = client.DownloadStringTaskAsync(uri)
                        Do
                            Threading.Thread.Sleep(5)
                            System.Windows.Forms.Application.DoEvents()
                        Loop Until fetch.IsCompleted
                        text = fetch.GetAwaiter().GetResult()
                    End Using
                End If
            Catch ex As Exception
                Out("load failed: " + url + " (" + ex.Message + ")")
                text = "<html><body>Impossibile visualizzare la pagina</body></html>"
                url = "res://ieframe.dll/navcancl.htm#" + url
            End Try
            ' a later navigation came while it was fetched
            If navigation <> navigations Then Return
            pageUrl = url
            pageText = text
            RaiseEngineEvent("LoadFinished", New Global.Mono.WebBrowser.LoadFinishedEventArgs(url))
            RaiseEngineEvent("LoadCommited", New Global.Mono.WebBrowser.LoadCommitedEventArgs(url))
        End Sub

        Private Shared Sub Out(line As String)
            SyncLock instances
                Console.WriteLine(line)
                Console.Out.Flush()
            End SyncLock
        End Sub

        ' What the browser, its document, element, window and navigation answer, by member name;
        ' what isn't here answers the empty value of its type.
        Private Function Answer(member As String, args As Object()) As Object
            If member.StartsWith("add_") OrElse member.StartsWith("remove_") Then
                Dim name As String = member.Substring(member.IndexOf("_"c) + 1)
                SyncLock handlers
                    Dim handler As [Delegate] = Nothing
                    handlers.TryGetValue(name, handler)
                    handlers(name) = If(member.StartsWith("add_"), [Delegate].Combine(handler, CType(args(0), [Delegate])), [Delegate].Remove(handler, CType(args(0), [Delegate])))
                End SyncLock
                Return Nothing
            End If
            Select Case member
                Case "Load"
                    Return Load(CType(args(0), IntPtr))
                Case "get_Initialized"
                    Return True
                Case "ExecuteScript"
                    Out("script: " + CStr(args(0)))
                Case "Go"
                    If TypeOf args(0) Is String Then Go(CStr(args(0)))
                Case "Reload"
                    ' Mono's WebBrowser.Refresh (as when a message box closes) drops the document
                    ' until the page has loaded again; an error page reloads the page it stands for
                    Go(Regex.Replace(pageUrl, "^res://[^#]*#", ""))
                Case "InvokeScript"
                    Out("script: " + Regex.Replace(CStr(args(0)), "^eval \('(.*)'\);$", "$1"))
                Case "get_Url"
                    Return pageUrl
                Case "get_Domain"
                    Return If(Uri.IsWellFormedUriString(pageUrl, UriKind.Absolute), New Uri(pageUrl).Host, "")
                Case "get_OuterHTML", "get_InnerHTML"
                    Return pageText
                Case "get_Document", "get_Navigation", "get_Window", "get_DocumentElement", "get_Body"
                    Return GetTransparentProxy()
                Case "GetHashCode"
                    Return pageUrl.GetHashCode()
                Case "get_Charset"
                    Return "utf-8"
            End Select
            Return Nothing
        End Function

        ' ---------------------------------------------------------------- page console

        Private Shared Sub PageConsole()
            Dim line As String = Console.ReadLine()
            While line IsNot Nothing
                Dim m As Match = Regex.Match(line.Trim(), "^window\.external\.(\w+)\((.*)\);?$")
                If m.Success Then
                    Dim name As String = m.Groups(1).Value
                    Dim args As Object() = PageArguments(m.Groups(2).Value)
                    Dim target As System.Windows.Forms.WebBrowser = Nothing
                    SyncLock instances
                        target = instances.Find(Function(b) b.ObjectForScripting IsNot Nothing)
                    End SyncLock
                    If target Is Nothing Then
                        Out("console: no page object to call")
                    Else
                        target.BeginInvoke(New Action(Sub() CallPageObject(target.ObjectForScripting, name, args)))
                    End If
                ElseIf line.Trim() <> "" Then
                    Out("console: not a window.external call: " + line)
                End If
                line = Console.ReadLine()
            End While
        End Sub

        Private Shared Sub CallPageObject(target As Object, name As String, args As Object())
            Try
                Dim result As Object = CallByName(target, name, CallType.Method, args)
                Out("return: " + name + " -> " + If(result Is Nothing, "Nothing", result.ToString()))
            Catch ex As Exception
                Dim inner As Exception = If(ex.InnerException, ex)
                Out("error: " + name + " -> " + inner.GetType().Name + ": " + inner.Message)
            End Try
        End Sub

        ' The script's literals: "text" or 'text', numbers, true/false and {key: value, ...}.
        Private Shared ReadOnly Literal As New Regex("\s*(?:""(?<s>(?:[^""\\]|\\.)*)""|'(?<s>(?:[^'\\]|\\.)*)'|(?<n>-?\d+(?:\.\d+)?)|(?<b>true|false)|(?<o>\{)|(?<k>\w+)\s*:|(?<c>\})|,)")

        Private Shared Function PageArguments(text As String) As Object()
            Dim values As New List(Of Object)
            Dim pos As Integer = 0
            PageValues(text, pos, values, Nothing)
            Return values.ToArray()
        End Function

        Private Shared Sub PageValues(text As String, ByRef pos As Integer, values As List(Of Object), keys As List(Of String))
            While pos < text.Length
                Dim m As Match = Literal.Match(text, pos)
                If Not m.Success OrElse m.Index <> pos Then Throw New FormatException("not a literal: " + text.Substring(pos))
                pos += m.Length
                If m.Groups("c").Success Then Return
                If m.Groups("k").Success Then
                    keys.Add(m.Groups("k").Value)
                ElseIf m.Groups("s").Success Then
                    values.Add(Regex.Unescape(m.Groups("s").Value))
                ElseIf m.Groups("n").Success Then
                    values.Add(If(m.Groups("n").Value.Contains("."), CObj(Val(m.Groups("n").Value)), CObj(CInt(m.Groups("n").Value))))
                ElseIf m.Groups("b").Success Then
                    values.Add(m.Groups("b").Value = "true")
                ElseIf m.Groups("o").Success Then
                    Dim fieldValues As New List(Of Object)
                    Dim fieldNames As New List(Of String)
                    PageValues(text, pos, fieldValues, fieldNames)
                    values.Add(PageObject(fieldNames, fieldValues))
                End If
            End While
        End Sub

        ' A {key: value} literal as an object whose public fields are its keys, so that late
        ' binding reads them as the page's script object.
        Private Shared Function PageObject(names As List(Of String), values As List(Of Object)) As Object
            Dim assembly = Reflection.Emit.AssemblyBuilder.DefineDynamicAssembly(New Reflection.AssemblyName("PageObject"), Reflection.Emit.AssemblyBuilderAccess.Run)
            Dim builder = assembly.DefineDynamicModule("PageObject").DefineType("PageObject", Reflection.TypeAttributes.Public)
            For Each name As String In names
                builder.DefineField(name, GetType(Object), Reflection.FieldAttributes.Public)
            Next
            Dim result As Object = Activator.CreateInstance(builder.CreateType())
            For i As Integer = 0 To names.Count - 1
                result.GetType().GetField(names(i)).SetValue(result, values(i))
            Next
            Return result
        End Function

    End Class

    ' Mono creates the engine through the ProxyAttribute of this context-bound class: what it gets
    ' is the Engine's proxy, which stands for the browser, its document, elements, window and
    ' navigation alike, each member answered by name.
    <EngineProxy()>
    Public Class WebBrowser
        Inherits ContextBoundObject
    End Class

    <AttributeUsage(AttributeTargets.Class)>
    Friend Class EngineProxyAttribute
        Inherits ProxyAttribute

        Public Overrides Function CreateInstance(serverType As Type) As MarshalByRefObject
            Return CType(New Engine(serverType).GetTransparentProxy(), MarshalByRefObject)
        End Function
    End Class
End Namespace
