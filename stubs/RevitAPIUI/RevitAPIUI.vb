' Stands in for Revit's UI API (RevitAPIUI.dll): the external application's interface and a ribbon
' that keeps its tabs, panels and buttons, so that the add-in builds and runs without Revit.
' Only the members that the add-in and its example use. Not Revit's own code.
Imports System.Windows.Media

Namespace Autodesk.Revit.UI

    Public Enum Result
        Succeeded
        Failed
    End Enum

    Public Enum Tab
        AddIns
    End Enum

    Public Enum ContextualHelpType
        Url
    End Enum

    Public Interface IExternalApplication
        Function OnStartup(ByVal application As UIControlledApplication) As Result
        Function OnShutdown(ByVal application As UIControlledApplication) As Result
    End Interface

    Public Class UIApplication
    End Class

    Public Class UIControlledApplication
        ' Revit allows this many custom tabs on its ribbon.
        Public Const MaxCustomTabs As Integer = 20
        Private ReadOnly tabs As New Dictionary(Of String, List(Of RibbonPanel))
        Private ReadOnly addInsPanels As New List(Of RibbonPanel)

        ' Throws KeyNotFoundException where the ribbon has no such tab.
        Public Function GetRibbonPanels(ByVal tabName As String) As List(Of RibbonPanel)
            Return tabs(tabName)
        End Function

        ''' <summary>
        ''' Whatever tab is passed, this stub returns its single Add-Ins panel list, while Revit
        ''' returns the panels of the built-in tab named.
        ''' </summary>
        Public Function GetRibbonPanels(ByVal tab As Tab) As List(Of RibbonPanel)
            Return addInsPanels
        End Function

        Public Sub CreateRibbonTab(ByVal tabName As String)
            If tabs.Count >= MaxCustomTabs Then
                Throw New Autodesk.Revit.Exceptions.InvalidOperationException("The ribbon holds " & MaxCustomTabs & " custom tabs already.")
            End If
            tabs.Add(tabName, New List(Of RibbonPanel))
        End Sub

        Public Function CreateRibbonPanel(ByVal tabName As String, ByVal panelName As String) As RibbonPanel
            Return AddPanel(GetRibbonPanels(tabName), panelName)
        End Function

        ''' <summary>
        ''' The tab argument is ignored here too, and a panel name already used on the Add-Ins tab
        ''' is simply added again, where Revit throws an ArgumentException for a duplicate panel
        ''' name.
        ''' </summary>
        Public Function CreateRibbonPanel(ByVal tab As Tab, ByVal panelName As String) As RibbonPanel
            Return AddPanel(addInsPanels, panelName)
        End Function

        Private Shared Function AddPanel(ByVal panels As List(Of RibbonPanel), ByVal panelName As String) As RibbonPanel
            Dim panel As New RibbonPanel(panelName)
            panels.Add(panel)
            Return panel
        End Function
    End Class

    Public Class RibbonPanel
        Private ReadOnly items As New List(Of RibbonItem)
        Public ReadOnly Property Name As String
        Public Property Title As String

        Friend Sub New(ByVal name As String)
            Me.Name = name
            Title = name
        End Sub

        Public Function AddItem(ByVal itemData As PushButtonData) As RibbonItem
            Dim button As New PushButton(itemData)
            items.Add(button)
            Return button
        End Function

        Public Function GetItems() As IList(Of RibbonItem)
            Return items
        End Function
    End Class

    Public Class PushButtonData
        Public ReadOnly Property Name As String
        Public ReadOnly Property Text As String
        Public ReadOnly Property AssemblyName As String
        Public ReadOnly Property ClassName As String

        Public Sub New(ByVal name As String, ByVal text As String, ByVal assemblyName As String, ByVal className As String)
            Me.Name = name
            Me.Text = text
            Me.AssemblyName = assemblyName
            Me.ClassName = className
        End Sub
    End Class

    Public Class ContextualHelp
        Public ReadOnly Property HelpType As ContextualHelpType
        Public ReadOnly Property HelpPath As String

        Public Sub New(ByVal helpType As ContextualHelpType, ByVal helpPath As String)
            Me.HelpType = helpType
            Me.HelpPath = helpPath
        End Sub
    End Class

    Public MustInherit Class RibbonItem
        Private help As ContextualHelp
        Public ReadOnly Property Name As String
        Public Property ItemText As String
        Public Property ToolTip As String

        Protected Sub New(ByVal name As String, ByVal text As String)
            Me.Name = name
            ItemText = text
        End Sub

        Public Sub SetContextualHelp(ByVal contextualHelp As ContextualHelp)
            help = contextualHelp
        End Sub

        Public Function GetContextualHelp() As ContextualHelp
            Return help
        End Function
    End Class

    Public MustInherit Class RibbonButton
        Inherits RibbonItem
        Public Property Image As ImageSource
        Public Property LargeImage As ImageSource

        Protected Sub New(ByVal name As String, ByVal text As String)
            MyBase.New(name, text)
        End Sub
    End Class

    Public Class PushButton
        Inherits RibbonButton
        Public ReadOnly Property AssemblyName As String
        Public ReadOnly Property ClassName As String

        Friend Sub New(ByVal data As PushButtonData)
            MyBase.New(data.Name, data.Text)
            AssemblyName = data.AssemblyName
            ClassName = data.ClassName
        End Sub
    End Class

End Namespace
