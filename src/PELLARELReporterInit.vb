' Adds a "Reporter" button to the Revit ribbon at startup and applies any pending update package
' recorded in the registry. OnStartup finds or creates the "PELLAREL Tools" tab, falling back to
' the Add-Ins tab, then reuses a panel with a matching name or creates one. The button it adds
' launches a class in a sibling DLL. It then reads the stored download path and, if that file
' exists, unzips it and writes the outcome back to the registry. The registry helpers share one
' rule for choosing HKCU, the HKCU VirtualStore mirror or HKLM, so values written by SaveReg are
' found again by ReadReg.
Imports System.IO
Imports System.Windows.Media.Imaging
Imports Microsoft.Win32
Imports Autodesk.Revit.Attributes
Imports Autodesk.Revit.UI
Imports Autodesk.Revit.Exceptions
Imports Ionic.Zip
Imports System.Windows.Media
<Transaction(TransactionMode.Manual), Regeneration(RegenerationOption.Manual)> Public Class PELLARELReporterInit
    Implements Autodesk.Revit.UI.IExternalApplication
    Public Shared m_app As UIApplication
    ''' <summary>
    ''' This is read once, when regpath is initialized, so assigning it later does not move the
    ''' registry location.
    ''' </summary>
    Public Shared productrelease As String = "2019"
    ''' <summary>
    ''' The registry location follows productrelease. With "2019", values go under SOFTWARE\PELLAREL
    ''' Tools\Reporter\2019\&lt;subpath&gt;.
    ''' </summary>
    Public Shared regpath As String = "PELLAREL Tools\Reporter\" & productrelease


    ''' <summary>
    ''' Nothing is held that needs releasing at shutdown.
    ''' </summary>
    Public Function OnShutdown(ByVal application As UIControlledApplication) As Result Implements IExternalApplication.OnShutdown
        Return Result.Succeeded
    End Function

    Public Function OnStartup(ByVal app As UIControlledApplication) As Result Implements IExternalApplication.OnStartup
        Try
            Dim sDLLName As String = "PELLAREL_Reporter.dll"
            Dim sClassName As String = "PELLARELReporter.clStart"
            Dim sThisDLL As String = "DorsaZa.dll"
            Dim sButtonName As String = "Reporter"
            Dim sButtonInternalName As String = "Reporter"
            Dim sTooltipText As String = "PELLAREL Reporter"

            Dim Ribbon_32x32_Name As String = "PELLAREL_Reporter_Ribbon_32x32_96.png"

            Dim Ribbon_16x16_Name As String = "PELLAREL_Reporter_Ribbon_16x16_96.png"

            Dim sPanelName As String = "PELLAREL Reporter"

            Dim sDLLpath As String = Me.GetType.Assembly.Location
            ' Swaps this add-in's file name for the reporter's in the same folder, e.g.
            ' "C:\Addins\DorsaZa.dll" becomes "C:\Addins\PELLAREL_Reporter.dll". Replace is
            ' case-sensitive, so if the loaded file name differs in case the path is left
            ' unchanged.
            Dim sPath As String = sDLLpath.Replace(sThisDLL, sDLLName)

            Dim panelAvailable As Boolean = False

            Dim sTab As String = "PELLAREL Tools"
            Dim PELLARELPanels As List(Of RibbonPanel) = Nothing
            Dim bTabExisted As Boolean = True
            Dim bInTab As Boolean = False
            ' GetRibbonPanels throws when the tab does not exist, so this catch serves as the
            ' existence test.
            Try
                PELLARELPanels = app.GetRibbonPanels(sTab) ''''new feature of 2013
            Catch ex As Exception
                bTabExisted = False ''''we can create our tab first
                ' If CreateRibbonTab fails with InvalidOperationException, the panel goes on the
                ' Add-Ins tab, and bInTab tells the creation step below which tab to use. Any
                ' other exception type reaches the outer catch and OnStartup returns Failed.
                Try
                    app.CreateRibbonTab(sTab)
                    PELLARELPanels = app.GetRibbonPanels(sTab)
                Catch ex1 As Autodesk.Revit.Exceptions.InvalidOperationException
                    PELLARELPanels = app.GetRibbonPanels(Autodesk.Revit.UI.Tab.AddIns)   'could not create it so load ( should not appear) in the Addin tab
                    bInTab = True
                End Try
            End Try

            ' One PushButtonData serves both branches. When the button is clicked, Revit loads
            ' sClassName from the assembly at sPath.
            Dim buttonData As PushButtonData = New PushButtonData(sButtonName, sButtonInternalName, sPath, sClassName)


            ' Only the first panel whose name matches ignoring case gets the button; for example,
            ' "pellarel reporter" matches. Exit For stops a second button being added.
            For Each PELLARELPanel As RibbonPanel In PELLARELPanels
                If PELLARELPanel.Name.ToUpper.Equals(sPanelName.ToUpper) Then '.. this needs to be case independent check
                    panelAvailable = True

                    'Create Reporter Button
                    Dim rptButton As PushButton = CType(PELLARELPanel.AddItem(buttonData), PushButton)
                    rptButton.ToolTip = sTooltipText
                    rptButton.LargeImage = GetImageStream(Ribbon_32x32_Name)
                    rptButton.Image = GetImageStream(Ribbon_16x16_Name)

                    Dim contexthelp As ContextualHelp = New ContextualHelp(ContextualHelpType.Url, "http://help.reporter-tools.example/support/categories/reporter/")

                    rptButton.SetContextualHelp(contexthelp)
                    Exit For
                End If
            Next

            ' This runs when no matching panel was found, either because the tab was new or
            ' because it held other panels only.
            If Not panelAvailable Then
                Dim ribbonPanel As RibbonPanel
                If bInTab Then
                    ribbonPanel = app.CreateRibbonPanel(Autodesk.Revit.UI.Tab.AddIns, sPanelName)
                Else
                    ribbonPanel = app.CreateRibbonPanel(sTab, sPanelName)
                End If
                ribbonPanel.Title = "" ''''''makes it blank if possible.
                'Create Reporter Button
                Dim rptButton As PushButton = CType(ribbonPanel.AddItem(buttonData), PushButton)
                rptButton.ToolTip = sTooltipText
                rptButton.LargeImage = GetImageStream(Ribbon_32x32_Name)
                rptButton.Image = GetImageStream(Ribbon_16x16_Name)

                Dim contexthelp As ContextualHelp = New ContextualHelp(ContextualHelpType.Url, "http://help.reporter-tools.example/support/categories/reporter/")

                rptButton.SetContextualHelp(contexthelp)
            End If


            ''''check to see if update file is downloaded

            Dim downloadedFile As String = ReadReg(False, "Update", "Download File")
            ' ReadReg returns "" when the key or value is missing, so a blank or whitespace path
            ' means no update is pending.
            If Not downloadedFile.Trim = "" Then
                If IO.File.Exists(downloadedFile) Then
                    ' The zip is extracted into the folder given by
                    ' My.Application.Info.DirectoryPath.
                    If unzipfile(My.Application.Info.DirectoryPath, downloadedFile) Then
                        ' SaveReg takes a String, so True is stored as the text "True".
                        SaveReg(False, "Update", "Status", True)
                        ' Clearing the path stops the same package being extracted again on the
                        ' next startup. On failure the path is kept, so extraction is retried next
                        ' time.
                        SaveReg(False, "Update", "Download File", "")

                    Else
                        SaveReg(False, "Update", "Status", False)
                    End If
                End If

            End If

        Catch ex As Exception

            Return Result.Failed

        End Try

        Return Result.Succeeded

    End Function


    'Transform Image file into Icon bitmap used for user interface display.
    Private Function GetImageStream(ByVal ResourceName As String) As ImageSource
        ' The name must match a manifest resource name exactly. If no stream is found, Nothing is
        ' returned and the button gets no image.
        Dim bmpImageSource As ImageSource
        Dim BitmapDecoder As PngBitmapDecoder
        Dim myStream As Stream = My.Application.GetType.Assembly.GetManifestResourceStream(ResourceName)
        If Not IsNothing(myStream) Then
            ' Only the first frame of the PNG is used as the image.
            BitmapDecoder = New PngBitmapDecoder(myStream, BitmapCreateOptions.PreservePixelFormat, BitmapCacheOption.Default)
            bmpImageSource = BitmapDecoder.Frames(0)
        End If
        Return bmpImageSource
    End Function

    Private Shared Function unzipfile(ByVal ZipExtractFolder As String, ByVal ZipFileToExtract As String) As Boolean
        Try
            Using zip As ZipFile = ZipFile.Read(ZipFileToExtract)
                ' An empty folder resolves to the current directory. The trailing separator added
                ' below stops a sibling folder from passing the prefix test; for example, root
                ' "C:\App\" rejects "C:\AppX\a.dll", which a bare "C:\App" would accept.
                Dim extractRoot As String = Path.GetFullPath(If(String.IsNullOrEmpty(ZipExtractFolder), ".", ZipExtractFolder))
                If Not extractRoot.EndsWith(Path.DirectorySeparatorChar.ToString()) Then
                    extractRoot &= Path.DirectorySeparatorChar
                End If
                For Each entry As ZipEntry In zip
                    ' An entry named "..\a.dll" resolves above extractRoot and throws, which ends
                    ' the loop. Entries extracted before it stay on disk.
                    Dim targetPath As String = Path.GetFullPath(Path.Combine(extractRoot, entry.FileName))
                    If Not targetPath.StartsWith(extractRoot, StringComparison.OrdinalIgnoreCase) Then
                        Throw New IOException("Zip entry is outside the extraction folder: " & entry.FileName)
                    End If
                    ' Existing files, such as DLLs from an earlier install, are replaced without a
                    ' prompt.
                    entry.Extract(ZipExtractFolder, ExtractExistingFileAction.OverwriteSilently)
                Next
            End Using

        Catch ex As Exception
            ' Every failure, whether a bad archive, a rejected entry or a locked file, shows the
            ' full exception text and returns False. OnStartup then records Status as False.
            MsgBox(ex.ToString, MsgBoxStyle.Critical)
            Return False
        End Try
        Return True
    End Function


#Region "Registry Settings"

    ''' <summary>
    ''' When HKCU is True, values go under HKCU\SOFTWARE\regpath. Otherwise admins write to HKLM and
    ''' other users to the HKCU VirtualStore mirror of that HKLM path. A missing key is created
    ''' through a writable parent, and CreateSubKey creates intermediate keys too. For example,
    ''' ("Update", "Status") with an admin writes HKLM\SOFTWARE\PELLAREL Tools\Reporter\2019\Update,
    ''' value Status.
    ''' </summary>
    Private Shared Sub SaveReg(ByVal HKCU As Boolean, ByVal subpath As String, ByVal keystr As String, ByVal regvalue As String) 'Save to the right registry
        Dim key As RegistryKey
        Dim key1 As RegistryKey
        If HKCU Then
            key = Registry.CurrentUser.OpenSubKey("SOFTWARE\" & regpath & "\" & subpath, True)
            If IsNothing(key) Then
                key1 = Registry.CurrentUser.OpenSubKey("SOFTWARE", True)
                key = key1.CreateSubKey(regpath & "\" & subpath)
                key1.Close()
            End If
        Else
            Dim roleUser As System.Security.Principal.WindowsPrincipal = New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent())
            If Not roleUser.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator) Then
                key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Classes\VirtualStore\MACHINE\SOFTWARE\" & regpath & "\" & subpath, True)
                If IsNothing(key) Then
                    key1 = Registry.CurrentUser.OpenSubKey("SOFTWARE\Classes\VirtualStore\MACHINE\SOFTWARE\", True)
                    key = key1.CreateSubKey(regpath & "\" & subpath)
                    key1.Close()
                End If
            Else
                key = Registry.LocalMachine.OpenSubKey("SOFTWARE\" & regpath & "\" & subpath, True)
                If IsNothing(key) Then
                    key1 = Registry.LocalMachine.OpenSubKey("SOFTWARE", True)
                    key = key1.CreateSubKey(regpath & "\" & subpath)
                    key1.Close()
                End If
            End If
        End If
        ' A String value is written as REG_SZ, and an existing value of the same name is
        ' overwritten.
        key.SetValue(keystr, regvalue)
        key.Close()
    End Sub

    ''' <summary>
    ''' The key choice matches SaveReg, so a value is found again only if the user's admin role is
    ''' the same as when it was written. The key is opened read-only. A missing key or value returns
    ''' Defvalue.
    ''' </summary>
    Private Shared Function ReadReg(ByVal HKCU As Boolean, ByVal subpath As String, ByVal keystr As String, Optional ByVal Defvalue As String = "") As String 'Reads the proper reg key.
        Dim key As RegistryKey
        Dim readvalue As Object
        If HKCU Then
            key = Registry.CurrentUser.OpenSubKey("SOFTWARE\" & regpath & "\" & subpath, False)
        Else
            Dim roleUser As System.Security.Principal.WindowsPrincipal = New System.Security.Principal.WindowsPrincipal(System.Security.Principal.WindowsIdentity.GetCurrent())
            If Not roleUser.IsInRole(System.Security.Principal.WindowsBuiltInRole.Administrator) Then
                key = Registry.CurrentUser.OpenSubKey("SOFTWARE\Classes\VirtualStore\MACHINE\SOFTWARE\" & regpath & "\" & subpath, False)
            Else
                key = Registry.LocalMachine.OpenSubKey("SOFTWARE\" & regpath & "\" & subpath, False)
            End If
        End If
        If IsNothing(key) Then Return Defvalue
        If Not key.GetValue(keystr) Is Nothing Then
            readvalue = key.GetValue(keystr)
        Else
            readvalue = Defvalue
        End If
        key.Close()
        ' CStr turns a non-string registry value, such as a DWORD, into text.
        Return CStr(readvalue)
    End Function
#End Region

End Class
