''' <summary>
''' One test's world: a fresh start folder (current directory and __CD__), an emptied registry
''' (MONO_REGISTRY_PATH points at a folder of the test run), and weltanor shown as the program
''' shows it, with message boxes answered by a timer.
''' </summary>
Public Class Sandbox
    Implements IDisposable

    Public Const Dbg As String = "HKEY_LOCAL_MACHINE\SOFTWARE\Wow6432Node\FSDBGTools\dbg"
    Public ReadOnly Start As String = Path.Combine(Path.GetTempPath(), "zenlafen-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Messages As New List(Of String)
    Public Answer As String = "OK"
    ''' <summary>The file a file dialog is answered with.</summary>
    Public FileToOpen As String
    Public Form As zenlafen.weltanor
    Public Root As String
    Private ReadOnly Clicker As New Timer With {.Interval = 50}
    Private ReadOnly Answered As New HashSet(Of Form)

    Private Shared ReadOnly ProgramData As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), "JalviBex")

    Public Sub New(Optional edition As String = Nothing, Optional dbgbins As Boolean = True)
        For Each key In {"SOFTWARE\Wow6432Node", "SYSTEM\CurrentControlSet\Services"}
            Registry.LocalMachine.DeleteSubKeyTree(key, False)
        Next
        If Directory.Exists(ProgramData) Then Directory.Delete(ProgramData, True)
        ' Mono's file dialog can open only in an existing folder: the program's C:\ is none here,
        ' and the desktop folder is where it goes instead.
        Directory.CreateDirectory(Environment.GetFolderPath(Environment.SpecialFolder.DesktopDirectory))
        Directory.CreateDirectory(Start)
        Environment.CurrentDirectory = Start
        Environment.SetEnvironmentVariable("__CD__", Start & Path.DirectorySeparatorChar)
        If edition IsNot Nothing Then Root = ProductStub.Product.Lay(edition, Start)
        If dbgbins Then CopyTree(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dbgbins"), Path.Combine(Start, "dbgbins"))
        AddHandler Clicker.Tick, AddressOf AnswerBoxes
        Clicker.Start()
    End Sub

    Public Sub Show()
        Form = New zenlafen.weltanor()
        Form.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>A control or menu item of the form, by its designer name.</summary>
    Public Function Item(name As String) As Object
        Return Form.GetType().GetProperty(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(Form)
    End Function

    Public Sub Tick(ParamArray names As String())
        For Each name In names
            Item(name).Checked = True
        Next
    End Sub

    Public Sub Click(name As String, Optional answer As String = "OK")
        Me.Answer = answer
        Messages.Clear()
        Item(name).PerformClick()
        Application.DoEvents()
    End Sub

    ' Each answer is clicked after the tick returns, so that a box the click opens is answered too.
    Private Sub AnswerBoxes(sender As Object, e As EventArgs)
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        For Each box In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot Me.Form AndAlso f.Visible).ToList()
            If Not Answered.Add(box) Then Continue For
            Dim kind = box.GetType()
            Dim button As Button
            If kind.Name = "DialogForm" Then
                Dim owner = kind.GetFields(flags).Select(Function(f) f.GetValue(box)).OfType(Of FileDialog)().First()
                GetType(FileDialog).GetField("fileNameComboBox", flags).GetValue(owner).Text = FileToOpen
                button = GetType(FileDialog).GetField("openSaveButton", flags).GetValue(owner)
            ElseIf kind.Name = "MessageBoxForm" Then
                Messages.Add(kind.GetField("msgbox_text", flags).GetValue(box))
                Dim buttons = CType(kind.GetField("buttons", flags).GetValue(box), Button()).Where(Function(b) b IsNot Nothing).ToList()
                button = If(buttons.FirstOrDefault(Function(b) b.Text.Replace("&", "") = Answer), buttons.First())
            Else
                ' Another form of the program, such as the About box: note its labels, then accept.
                Messages.AddRange(box.Controls.OfType(Of Label)().Select(Function(l) l.Text))
                button = box.AcceptButton
            End If
            box.BeginInvoke(New MethodInvoker(AddressOf button.PerformClick))
        Next
    End Sub

    Public Function Flag(name As String) As String
        Return Registry.GetValue(Dbg, name, Nothing)
    End Function

    Public Shared Function ServiceStatus(name As String) As String
        Return Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Services\" & name, "Status", Nothing)
    End Function

    ''' <summary>A log line's text after its time stamp, as dbgtool writes it.</summary>
    Public Shared Function Entry(feature As String, message As String) As String
        Return "(4):  " & feature.PadRight(40) & " - " & message
    End Function

    Public Function Log() As String
        Return If(File.Exists(Path.Combine(Start, "Logfile.log")), File.ReadAllText(Path.Combine(Start, "Logfile.log")), "")
    End Function

    ''' <summary>The text of a file under the product root, given with / separators.</summary>
    Public Function Text(relative As String) As String
        Return File.ReadAllText(Path.Combine(Root, relative)).Trim()
    End Function

    Public Shared Sub CopyTree(source As String, target As String)
        For Each file In Directory.GetFiles(source, "*", SearchOption.AllDirectories)
            Dim destination = Path.Combine(target, file.Substring(source.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(destination))
            IO.File.Copy(file, destination, True)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Clicker.Stop()
        Clicker.Dispose()
        If Form IsNot Nothing Then Form.Dispose()
        Environment.CurrentDirectory = Path.GetTempPath()
        Directory.Delete(Start, True)
        If Directory.Exists(ProgramData) Then Directory.Delete(ProgramData, True)
    End Sub
End Class
