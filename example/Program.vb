' Does Revit's part at its start, and no more: reads the .addin manifest beside this program,
' creates the external application that it names, starts it on the stand-in's ribbon, prints what
' it put there, and shuts it down.
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports Autodesk.Revit.UI

Module Program

    Sub Main()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim addIn As XElement = XDocument.Load(Path.Combine(folder, "PELLAREL.addin")).Root.Element("AddIn")
        Dim assemblyPath As String = Path.Combine(folder, addIn.Element("Assembly").Value)
        Dim className As String = addIn.Element("FullClassName").Value
        Dim app As IExternalApplication = CType(Assembly.LoadFrom(assemblyPath).CreateInstance(className), IExternalApplication)
        Console.WriteLine("Loaded " & className & " from " & assemblyPath)

        Dim revit As New UIControlledApplication()
        Console.WriteLine("OnStartup: " & app.OnStartup(revit).ToString())
        PrintRibbon(revit)
        Console.WriteLine("OnShutdown: " & app.OnShutdown(revit).ToString())
    End Sub

    ' Kept out of Main, which then compiles where WPF, the buttons' image type, is missing.
    Private Sub PrintRibbon(ByVal revit As UIControlledApplication)
        Dim tabName As String = "PELLAREL Tools"
        Dim panels As List(Of RibbonPanel)
        Try
            panels = revit.GetRibbonPanels(tabName)
        Catch ex As KeyNotFoundException
            tabName = "Add-Ins"
            panels = revit.GetRibbonPanels(Tab.AddIns)
        End Try
        For Each panel As RibbonPanel In panels
            Console.WriteLine("Tab: " & tabName & ", panel: " & panel.Name)
            For Each button As PushButton In panel.GetItems()
                Console.WriteLine("  Button: " & button.Name & ", text: " & button.ItemText)
                Console.WriteLine("  Assembly: " & button.AssemblyName & ", class: " & button.ClassName)
                Console.WriteLine("  Tooltip: " & button.ToolTip)
                Console.WriteLine("  Large image set: " & (button.LargeImage IsNot Nothing) & ", image set: " & (button.Image IsNot Nothing))
                Console.WriteLine("  Help: " & button.GetContextualHelp().HelpPath)
            Next
        Next
    End Sub

End Module
