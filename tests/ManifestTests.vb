Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports Autodesk.Revit.UI
Imports Xunit

' The add-in as Revit finds it: through the .addin manifest beside the assembly.
Public Class ManifestTests

    <Fact>
    Public Sub ManifestNamesTheExternalApplicationWithItsIcons()
        Dim folder As String = AppDomain.CurrentDomain.BaseDirectory
        ' XElement.Element returns Nothing when the element is absent, so a manifest without an
        ' AddIn, Assembly or FullClassName element fails with a NullReferenceException rather than
        ' a failed assertion.
        Dim addIn As XElement = XDocument.Load(Path.Combine(folder, "PELLAREL.addin")).Root.Element("AddIn")
        Assert.Equal("Application", addIn.Attribute("Type").Value)
        Dim assembly As Assembly = Assembly.LoadFrom(Path.Combine(folder, addIn.Element("Assembly").Value))
        ' The Assembly value is joined to the test's output folder, so it must be a file name or
        ' relative path, and the file loaded must be DorsaZa.dll.
        Assert.Equal("DorsaZa.dll", Path.GetFileName(assembly.Location))

        Dim app As IExternalApplication = Assert.IsAssignableFrom(Of IExternalApplication)(assembly.CreateInstance(addIn.Element("FullClassName").Value))
        ' Only OnShutdown runs, on a fresh ribbon; OnStartup and its update step are left to
        ' UpdateTests.
        Assert.Equal(Result.Succeeded, app.OnShutdown(New UIControlledApplication()))
        ' Resource names are compared exactly, so both icons must be embedded with no prefix
        ' before these names.
        Assert.Contains("PELLAREL_Reporter_Ribbon_32x32_96.png", assembly.GetManifestResourceNames())
        Assert.Contains("PELLAREL_Reporter_Ribbon_16x16_96.png", assembly.GetManifestResourceNames())
    End Sub

End Class
