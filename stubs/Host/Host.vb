' Stand-in for the SolidWorks program: loads the add-ins named on its command line into the
' stand-in SolidWorks library and reads a user's commands (see README), or registers and
' unregisters them as regasm would.
'   host [--register | --unregister] Addin.dll...

Imports System.Reflection
Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports SolidWorks.Interop.sldworks
Imports SolidWorks.Interop.swconst

Module Host
    Function Main(ByVal args() As String) As Integer
        Dim register As Boolean = args.Contains("--register")
        Dim unregister As Boolean = args.Contains("--unregister")
        Dim sw As New SldWorks
        Dim addins As New List(Of Object)
        For Each dll In args.Where(Function(a) Not a.StartsWith("--"))
            Dim type As Type = Assembly.LoadFrom(Path.GetFullPath(dll)).GetTypes().First(Function(t) GetType(SolidWorks.Interop.swpublished.SwAddin).IsAssignableFrom(t))
            ' Only the add-in's own ComRegisterFunction or ComUnregisterFunction method is
            ' invoked, with its type as the argument. regasm would also write or remove the COM
            ' class registration keys, which this host does not touch.
            If register Or unregister Then
                Dim attribute As Type = If(register, GetType(ComRegisterFunctionAttribute), GetType(ComUnregisterFunctionAttribute))
                Dim method As MethodInfo = type.GetMethods().First(Function(m) m.IsDefined(attribute, False))
                Try
                    method.Invoke(Nothing, New Object() {type})
                Catch ex As TargetInvocationException
                    Console.WriteLine(type.FullName & "." & method.Name & " threw: " & ex.GetBaseException().Message)
                End Try
                PrintKeys(type)
            Else
                Dim addin As Object = Activator.CreateInstance(type)
                Console.WriteLine(type.FullName & ".ConnectToSW: " & addin.ConnectToSW(sw, addins.Count + 1).ToString())
                addins.Add(addin)
            End If
        Next
        If register Or unregister Then Return 0

        Console.Write("sw> ")
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing AndAlso line.Trim() <> "quit"
            Try
                Run(sw, addins, line.Trim())
            Catch ex As Exception
                Console.WriteLine("error: " & If(ex.InnerException, ex).Message)
            End Try
            Console.Write("sw> ")
            line = Console.ReadLine()
        End While

        For Each addin In addins
            Try
                Console.WriteLine(addin.GetType().FullName & ".DisconnectFromSW: " & addin.DisconnectFromSW().ToString())
            Catch ex As Exception
                Console.WriteLine(addin.GetType().FullName & ".DisconnectFromSW threw " & ex.GetType().Name & ": " & ex.Message)
            End Try
        Next
        Return 0
    End Function

    Sub Run(ByVal sw As SldWorks, ByVal addins As List(Of Object), ByVal line As String)
        Dim words() As String = line.Split(New Char() {" "c}, 3, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return
        Dim rest As String = line.Substring(words(0).Length).Trim()
        Dim page As PropertyManagerPage2 = sw.ActivePage
        If page Is Nothing AndAlso {"page", "select", "combo", "text", "check", "press", "ok", "cancel"}.Contains(words(0)) Then
            Console.WriteLine("no page on show")
            Return
        End If
        Select Case words(0)
            Case "new"
                sw.NewDocument(CType([Enum].Parse(GetType(swDocumentTypes_e), "swDoc" & rest, True), Integer))
            Case "open"
                sw.Open(rest)
            Case "saveas"
                sw.SaveAs(rest)
            Case "close"
                sw.CloseDoc()
            Case "docs"
                For Each doc In sw.Documents
                    Console.WriteLine(If(doc Is sw.ActiveDoc, "* ", "  ") & CType(doc.GetType(), swDocumentTypes_e).ToString() & " " & doc.GetPathName())
                Next
                For Each addin In addins
                    Console.WriteLine(addin.GetType().FullName & " handles " & addin.OpenDocumentsTable.Count & " document(s)")
                Next
            Case "menu"
                sw.Menu().ForEach(AddressOf Console.WriteLine)
            Case "cmd"
                sw.RunCommand(CInt(rest))
            Case "page"
                page.Describe().ForEach(AddressOf Console.WriteLine)
            Case "select", "combo"
                page.SelectItem(CInt(words(1)), CInt(words(2)))
            Case "text"
                page.EnterText(CInt(words(1)), If(words.Length > 2, words(2), ""))
            Case "check"
                page.Check(CInt(words(1)), words(2) = "on")
            Case "press"
                page.Press(CInt(rest))
            Case "ok", "cancel"
                page.Close(words(0) = "ok")
            Case Else
                Console.WriteLine("commands: new part|assembly|drawing, open PATH, saveas PATH, close, docs, menu, cmd N, page, select ID ITEM, text ID VALUE, check ID on|off, press ID, combo ID ITEM, ok, cancel, quit")
        End Select
    End Sub

    Sub PrintKeys(ByVal type As Type)
        Dim guid As String = "{" & type.GUID.ToString() & "}"
        Dim addinKey As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\SolidWorks\Addins\" & guid)
        Dim startupKey As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\SolidWorks\AddInsStartup\" & guid)
        If addinKey Is Nothing Then
            Console.WriteLine("HKLM\SOFTWARE\SolidWorks\Addins\" & guid & ": gone")
        Else
            Console.WriteLine("HKLM\SOFTWARE\SolidWorks\Addins\" & guid & ": Title=" & addinKey.GetValue("Title") & ", Description=" & addinKey.GetValue("Description"))
        End If
        If startupKey Is Nothing Then
            Console.WriteLine("HKCU\Software\SolidWorks\AddInsStartup\" & guid & ": gone")
        Else
            Console.WriteLine("HKCU\Software\SolidWorks\AddInsStartup\" & guid & ": " & startupKey.GetValue(Nothing))
        End If
    End Sub
End Module
