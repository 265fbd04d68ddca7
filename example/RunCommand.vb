' The host's part of running a plug-in command, on the stand-in host (stubs/Bricscad):
' load the plug-in as the host does, open the drawing as the active document, run the command, save the drawing.

Imports System.IO
Imports System.Reflection
Imports Bricscad.ApplicationServices

''' <summary>RunCommand &lt;drawing&gt; &lt;COMMAND&gt;: prompt answers come from standard input.</summary>
Module Program

    ''' <summary>The plug-in assembly, looked for next to this program.</summary>
    Private Const PluginFileName As String = "TORTERIO.dll"

    Function Main(args As String()) As Integer
        If args.Length <> 2 Then
            Console.WriteLine("Usage: RunCommand <drawing> <COMMAND>")
            Return 1
        End If
        Dim drawing = args(0)
        Dim commandName = args(1)

        Dim pluginPath = Path.Combine(Path.GetDirectoryName(Assembly.GetExecutingAssembly().Location), PluginFileName)
        If Not File.Exists(drawing) Then
            Console.WriteLine("Drawing not found: " & drawing)
            Return 1
        End If

        ' Load the plug-in as the host loads it.
        Dim plugin = Assembly.LoadFrom(pluginPath)
        Dim method = FindCommand(plugin, commandName)
        If method Is Nothing Then
            Console.WriteLine("Unknown command: " & commandName)
            Return 1
        End If

        ' Open the drawing as the active document.
        Dim doc = Application.DocumentManager.Open(drawing)

        ' Run the command; a Shared method needs no instance.
        Dim instance As Object = Nothing
        If Not method.IsStatic Then instance = Activator.CreateInstance(method.DeclaringType)
        Try
            method.Invoke(instance, Nothing)
        Catch ex As TargetInvocationException
            Console.WriteLine("Command " & commandName & " failed: " & ex.InnerException.ToString())
            Return 1
        End Try

        ' Save the drawing back to its file, in its original version.
        Dim db = doc.Database
        db.SaveAs(db.Filename, db.OriginalFileVersion)
        Return 0
    End Function

    ''' <summary>The Public method whose CommandMethod attribute has the given global name (case-insensitive), or Nothing.</summary>
    Private Function FindCommand(plugin As Assembly, commandName As String) As MethodInfo
        Dim types As Type()
        Try
            types = plugin.GetTypes()
        Catch ex As ReflectionTypeLoadException
            types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
        End Try
        For Each t In types
            For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static)
                For Each attr As Teigha.Runtime.CommandMethodAttribute In m.GetCustomAttributes(GetType(Teigha.Runtime.CommandMethodAttribute), False)
                    If String.Equals(attr.GlobalName, commandName, StringComparison.OrdinalIgnoreCase) Then Return m
                Next
            Next
        Next
        Return Nothing
    End Function

End Module
