Imports System.Reflection
Imports Bricscad.ApplicationServices
Imports TORTERIO.CBox
Imports TORTERIO.TORTERIOTools

''' <summary>
''' Does what the CBox host does with the plug-in: opens a drawing (the file given, else a new empty
''' one), finds the script items in the plug-in assembly, lists them and runs each on the active
''' document, then shows the host's messages.
''' </summary>
Module Program
    Sub Main(args As String())
        Dim doc As Document = If(args.Length > 0, Application.DocumentManager.Open(args(0), False), Application.DocumentManager.Add(""))
        Dim pluginPath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TORTERIOCBox.dll")
        Dim plugin As Assembly = Assembly.LoadFrom(pluginPath)
        For Each itemType In plugin.GetExportedTypes.Where(Function(t) t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(CBoxBase).IsAssignableFrom(t))
            Dim item = CType(Activator.CreateInstance(itemType), CBoxBase)
            item.initAssembly(pluginPath)
            Console.WriteLine(item.AcScriptItemGroupName & " | " & item.AcScriptItemName)
            Console.WriteLine("  " & item.AcScriptItemDescription.Replace(vbNewLine, " "))
            Dim lastMessage As Long = TORTERIOMessaging.MessagesLastID()
            Console.WriteLine("  executeFunction: " & item.executeFunction(doc))
            TORTERIOMessaging.MessagesShow(lastMessage)
        Next
    End Sub
End Module
