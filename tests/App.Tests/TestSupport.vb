Imports System.IO.Compression
Imports System.Reflection
Imports System.Text

' The dashboard and its dialogs share one message loop and the process environment.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Namespace RalmeLix.Tests

''' <summary>
''' A temporary home for one test: Mono takes ApplicationData and LocalApplicationData from the XDG
''' variables, so Dashboard.ini, the install folder and the EPLAN scripts are the test's own, and
''' the Start menu links and the Run key are moved by the program's own test variables.
''' </summary>
Public NotInheritable Class TestHome
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "RalmeLixTest_" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Root)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Folder("config"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Folder("data"))
        Environment.SetEnvironmentVariable("RALMELIX_SHORTCUT_ROOT", Path.Combine(Root, "links"))
        Environment.SetEnvironmentVariable("RALMELIX_RUNKEY", "Software\RalmeLixTests\" & Path.GetFileName(Root))
    End Sub

    ''' <summary>The folder Root/parts, created.</summary>
    Public Function Folder(ParamArray parts As String()) As String
        Dim result = Path.Combine({Root}.Concat(parts).ToArray())
        Directory.CreateDirectory(result)
        Return result
    End Function

    ''' <summary>Writes the settings the dashboard loads at its start; no EPLAN folders unless given.</summary>
    Public Function SaveSettings(Optional shortcuts As String = "", Optional programs As String = "", Optional eplan As String = "") As DashboardSettings
        Dim settings As New DashboardSettings With {.ShortcutsFolder = shortcuts, .ProgramFolders = programs, .EplanFolders = eplan}
        settings.Save()
        Return settings
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each open In Application.OpenForms.Cast(Of Form)().ToList()
            open.Dispose()
        Next
        Try
            Directory.Delete(Root, True)
        Catch
        End Try
    End Sub
End Class

''' <summary>Files in the formats the program reads: scripts, zips, signed modules and activations.</summary>
Public NotInheritable Class Make
    Private Sub New()
    End Sub

    ''' <summary>An executable shell script that writes its arguments to started.txt beside it.</summary>
    Public Shared Function Executable(ByVal path As String) As String
        Directory.CreateDirectory(IO.Path.GetDirectoryName(path))
        File.WriteAllText(path, "#!/bin/sh" & vbLf & "echo ""$@"" > """ & IO.Path.Combine(IO.Path.GetDirectoryName(path), "started.txt") & """" & vbLf)
        Process.Start("chmod", "+x """ & path & """").WaitForExit()
        Return path
    End Function

    ''' <summary>Waits up to five seconds for a started program's started.txt and returns its text.</summary>
    Public Shared Function Started(ByVal programPath As String) As String
        Dim marker = IO.Path.Combine(IO.Path.GetDirectoryName(programPath), "started.txt")
        For attempt = 1 To 50
            If File.Exists(marker) AndAlso New FileInfo(marker).Length > 0 Then Return File.ReadAllText(marker).Trim()
            Threading.Thread.Sleep(100)
        Next
        Return Nothing
    End Function

    Public Shared Function Zip(ByVal path As String, ParamArray entries As String()) As String
        ' entries: name, content, name, content ...
        Using archive = ZipFile.Open(path, ZipArchiveMode.Create)
            For index = 0 To entries.Length - 1 Step 2
                Using writer As New StreamWriter(archive.CreateEntry(entries(index)).Open())
                    writer.Write(entries(index + 1))
                End Using
            Next
        End Using
        Return path
    End Function

    Private Shared Function Base64Url(ByVal text As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(text)).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c)
    End Function

    ''' <summary>A module (.kds) as the loader's signed container, with an unchecked signature line.</summary>
    Public Shared Function SignedModule(ByVal program As String, ByVal licenseId As String, Optional machineId As String = "") As String
        Return "ZENVINOR-EPLAN-SIGNED-PACKAGE-V2" & vbLf &
            Base64Url("<Package><Entitlements><ProgramName>" & program & "</ProgramName><ProductVersion>1.2.0</ProductVersion>" &
                      "<LicenseId>" & licenseId & "</LicenseId><MachineId>" & machineId & "</MachineId><Company>Acme</Company>" &
                      "<ExpiresAt>2099-01-01T00:00:00Z</ExpiresAt></Entitlements></Package>") & vbLf & "c2lnbmF0dXJl" & vbLf
    End Function

    ''' <summary>A signed status file: an activation, or a blacklist with kind EplanRevocations.</summary>
    Public Shared Function Status(ByVal licenseId As String, ByVal revision As Integer, ByVal expires As String,
                                  Optional kind As String = "EplanActivation", Optional packageHash As String = "") As String
        Return "ZENVINOR-EPLAN-SIGNED-STATUS-V1" & vbLf &
            Base64Url("<" & kind & "><LicenseId>" & licenseId & "</LicenseId><Revision>" & revision.ToString() & "</Revision>" &
                      "<ExpiresAt>" & expires & "</ExpiresAt><PackageHash>" & packageHash & "</PackageHash></" & kind & ">") & vbLf & "c2lnbmF0dXJl" & vbLf
    End Function

    ''' <summary>An installed licensed module with its activations, as InstallModule leaves it.</summary>
    Public Shared Function InstalledModule(ByVal program As String, ByVal licenseId As String, ParamArray activations As String()) As String
        Dim folder = IO.Path.Combine(PackageInstaller.DefaultModuleRoot(), program)
        Directory.CreateDirectory(folder)
        File.WriteAllText(IO.Path.Combine(folder, "module.kds"), SignedModule(program, licenseId))
        File.WriteAllText(IO.Path.Combine(folder, PackageInstaller.ManifestName),
            "Type=LicensedModule" & vbLf & "Program=" & program & vbLf & "Version=1.2.0" & vbLf & "Module=module.kds" & vbLf & "LicenseId=" & licenseId & vbLf)
        For index = 0 To activations.Length - 1
            File.WriteAllText(IO.Path.Combine(folder, "activation" & index.ToString() & ".signed"), activations(index))
        Next
        Return folder
    End Function

    ''' <summary>An installed program package, as Install leaves it.</summary>
    Public Shared Function InstalledProgram(ByVal installFolder As String, ByVal program As String, ByVal version As String) As String
        Dim folder = IO.Path.Combine(installFolder, program)
        Executable(IO.Path.Combine(folder, program & ".exe"))
        File.WriteAllText(IO.Path.Combine(folder, PackageInstaller.ManifestName), "Program=" & program & vbLf & "Version=" & version & vbLf & "Exe=" & program & ".exe" & vbLf)
        Return folder
    End Function
End Class

''' <summary>Drives the dashboard and its dialogs as a user would, through its own handlers.</summary>
Public NotInheritable Class Ui
    Private Sub New()
    End Sub

    ''' <summary>Makes the dashboard and shows it; Shown scans the folders of the saved settings.</summary>
    Public Shared Function OpenDashboard() As DashboardForm
        Dim form As New DashboardForm()
        form.Show()
        Pump()
        Return form
    End Function

    Public Shared Sub Pump()
        For index = 1 To 5
            Application.DoEvents()
        Next
    End Sub

    Public Shared Function All(Of T As Control)(ByVal parent As Control) As List(Of T)
        Dim found As New List(Of T)
        For Each child As Control In parent.Controls
            If TypeOf child Is T Then found.Add(DirectCast(child, T))
            found.AddRange(All(Of T)(child))
        Next
        Return found
    End Function

    ''' <summary>The visible tiles in display order.</summary>
    Public Shared Function Tiles(ByVal form As Form) As List(Of DashboardTile)
        Return All(Of DashboardTile)(form).Where(Function(tile) tile.Visible).ToList()
    End Function

    Public Shared Function Tile(ByVal form As Form, ByVal title As String) As DashboardTile
        Return Tiles(form).Single(Function(candidate) candidate.Item.Title = title)
    End Function

    ''' <summary>The texts of the visible group headers and empty-group labels.</summary>
    Public Shared Function Rows(ByVal form As Form) As List(Of String)
        Return All(Of Label)(form).Where(Function(label) label.Visible AndAlso TypeOf label.Tag Is DashboardGroup).Select(Function(label) label.Text).ToList()
    End Function

    Public Shared Function Header(ByVal form As Form, ByVal groupTitle As String) As Label
        Return All(Of Label)(form).First(Function(label) TypeOf label.Tag Is DashboardGroup AndAlso
            DirectCast(label.Tag, DashboardGroup).Title = groupTitle)
    End Function

    Public Shared Function StatusText(ByVal form As Form) As String
        Return Field(Of Label)(form, "m_StatusLabel").Text
    End Function

    Public Shared Sub Click(ByVal parent As Control, ByVal text As String)
        All(Of Button)(parent).First(Function(button) button.Text.Replace("&&", "&") = text OrElse button.Text.Replace("&", "") = text).PerformClick()
    End Sub

    ''' <summary>Calls a protected or private method, such as OnKeyDown, as the control's own events do.</summary>
    Public Shared Function Raise(ByVal target As Object, ByVal method As String, ParamArray args As Object()) As Object
        Try
            Return target.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).
                First(Function(candidate) candidate.Name = method AndAlso candidate.GetParameters().Length = args.Length).Invoke(target, args)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    Public Shared Function Field(Of T)(ByVal target As Object, ByVal name As String) As T
        Return DirectCast(target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(target), T)
    End Function

    Public Shared Sub Key(ByVal control As Control, ByVal keyData As Keys)
        Raise(control, "OnKeyDown", New KeyEventArgs(keyData))
    End Sub

    Public Shared Sub Mouse(ByVal control As Control, ByVal method As String, ByVal button As MouseButtons)
        Raise(control, method, New MouseEventArgs(button, If(method = "OnMouseDoubleClick", 2, 1), 5, 5, 0))
    End Sub

    ''' <summary>Drops data on the control, as a drag from Explorer or a browser ends.</summary>
    Public Shared Sub Drop(ByVal control As Control, ByVal data As DataObject)
        Raise(control, "OnDragDrop", New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

    ''' <summary>Right-clicks the control and clicks the menu item that starts with text in the menu that opens.</summary>
    Public Shared Sub Menu(ByVal form As Form, ByVal control As Control, ByVal menuField As String, ByVal text As String)
        Mouse(control, "OnMouseUp", MouseButtons.Right)
        Dim strip = Field(Of ContextMenuStrip)(form, menuField)
        Dim item = strip.Items.OfType(Of ToolStripMenuItem)().First(Function(candidate) candidate.Text.StartsWith(text, StringComparison.Ordinal))
        strip.Close()
        item.PerformClick()
    End Sub

    ''' <summary>
    ''' Runs action while a timer hands each dialog it opens (message boxes included) to the next
    ''' answer. Returns the caption and text of every dialog seen; a dialog beyond the answers is
    ''' closed.
    ''' </summary>
    Public Shared Function Answer(ByVal action As Action, ParamArray answers As Action(Of Form)()) As List(Of String)
        Dim seen As New List(Of String)
        Dim before = Application.OpenForms.Cast(Of Form)().ToList()
        Dim handled As New HashSet(Of Form)
        Dim pending As New Queue(Of Action(Of Form))(answers)
        ' A dialog that is still open after this (an answer that did not close it) is closed, so a
        ' broken job fails its test instead of waiting for ever.
        Dim deadline = DateTime.Now.AddSeconds(20)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick,
                Sub()
                    If DateTime.Now > deadline Then
                        For Each open In Application.OpenForms.Cast(Of Form)().Where(Function(candidate) Not before.Contains(candidate)).ToList()
                            open.Close()
                        Next
                    End If
                    For Each open In Application.OpenForms.Cast(Of Form)().ToList()
                        If before.Contains(open) OrElse handled.Contains(open) OrElse Not open.Visible Then Continue For
                        handled.Add(open)
                        Dim message = open.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                        seen.Add(open.Text & ": " & If(message Is Nothing, String.Empty, CStr(message.GetValue(open))))
                        Dim handler As Action(Of Form) = If(pending.Count > 0, pending.Dequeue(), Sub(dialog) dialog.Close())
                        ' The answer runs from the dialog's own loop, so it may open a dialog in turn.
                        open.BeginInvoke(handler, open)
                    Next
                End Sub
            timer.Start()
            action()
            ' Work the action left for the message loop (BeginInvoke) may open dialogs too.
            Pump()
        End Using
        Return seen
    End Function

    ''' <summary>An answer that clicks the button with this text.</summary>
    Public Shared Function Press(ByVal text As String) As Action(Of Form)
        Return Sub(dialog) Click(dialog, text)
    End Function

    ''' <summary>An answer that types into the dialog's first text box, then clicks OK.</summary>
    Public Shared Function EnterText(ByVal text As String) As Action(Of Form)
        Return Sub(dialog)
                   All(Of TextBox)(dialog).First().Text = text
                   Click(dialog, "OK")
               End Sub
    End Function
End Class

End Namespace
