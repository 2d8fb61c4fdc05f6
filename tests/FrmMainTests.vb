Imports System.Text
Imports System.Threading
Imports Microsoft.Diagnostics.Runtime.Interop

Public Class FrmMainTests
    ''' <summary>
    ''' These flags let reflection reach private and shared members of the form and of the generated
    ''' My classes.
    ''' </summary>
    Private Const Any As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic
    Private Shared ReadOnly Program As Assembly = GetType(FrmMain).Assembly

    ''' <summary>A loaded FrmMain started without a dump, working in a new empty folder.</summary>
    Private Shared Function NewForm() As FrmMain
        ' The My application's command line is emptied before OnLoad runs, so the form loads with
        ' no dump argument.
        Dim app = Program.GetType("SHARCrashAnalyzer.My.MyProject").GetProperty("Application", Any).GetValue(Nothing)
        app.GetType().GetProperty("InternalCommandLine", Any).SetValue(app, Array.AsReadOnly(New String() {}))
        Dim form As New FrmMain
        Invoke(form, "OnLoad", EventArgs.Empty)
        ' The fresh folder becomes current after loading, so each form gets an empty folder. Both
        ' WriteDump's files and any file the analysis writes, such as shar_functions.csv, land
        ' there.
        Directory.SetCurrentDirectory(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName)
        Return form
    End Function

    Private Shared Function Invoke(target As Object, method As String, ParamArray args As Object()) As Object
        ' The lookup is by name alone, so the named method must not have overloads among the
        ' members that Any reaches.
        Return target.GetType().GetMethod(method, Any).Invoke(target, args)
    End Function

    Private Shared Function Control(form As FrmMain, name As String) As Object
        ' VB exposes designer WithEvents controls as properties, which is why they are read
        ' through GetProperty.
        Return GetType(FrmMain).GetProperty(name, Any).GetValue(form)
    End Function

    ''' <summary>Writes an x86 minidump in the current folder: an access violation reading 0x10 at
    ''' 004013a4 in thread 7, whose EBP chain returns to 00401340 and 00401150, in module game.exe.</summary>
    Private Shared Function WriteDump(name As String) As String
        ' Offsets 0xB4, 0xB8 and 0xC4 in the context are where WDebugControl reads ebp, eip and
        ' esp. The stack holds two EBP links: SB+0x10 points to SB+0x40 with return 00401340, and
        ' SB+0x40 points to SB+0x80 with return 00401150. SB+0x80 is still inside the 256 captured
        ' bytes and reads 0. The walk therefore yields three frames, at eip 004013a4, 00401340 and
        ' 00401150.
        Const StackBase As UInteger = &H19F000
        Dim stack(255) As Byte, context(&H2CB) As Byte
        For Each v In {(stack, &H10, StackBase + &H40UI), (stack, &H14, &H401340UI), (stack, &H40, StackBase + &H80UI), (stack, &H44, &H401150UI),
                       (context, &HB4, StackBase + &H10UI), (context, &HB8, &H4013A4UI), (context, &HC4, StackBase)}
            BitConverter.GetBytes(v.Item3).CopyTo(v.Item1, v.Item2)
        Next
        Dim moduleName = Encoding.Unicode.GetBytes("C:\Games\game.exe")
        ' The data sits after the 32-byte header and four 12-byte directory entries, so the
        ' context starts at 80. The context is 716 bytes, so the stack starts at 796 and the name
        ' length at 1052. The name is 34 bytes of UTF-16, so the thread list starts at 1090, the
        ' modules at 1142 and the exception at 1254.
        Dim contextRva As UInteger = 80, stackRva As UInteger = 80 + 716, nameRva As UInteger = stackRva + 256
        Dim threads As UInteger = nameRva + 4 + moduleName.Length, modules As UInteger = threads + 52, exception As UInteger = modules + 112
        Using w As New BinaryWriter(File.Create(name))
            ' The header's count is 4 and its directory RVA is 32. The entries are thread list 3,
            ' module list 4, exception 6 and memory list 5, each given as type, size and RVA.
            ' There is no SystemInfo stream, so MiniDump's architecture check never runs.
            For Each d In {&H504D444DUI, &HA793UI, 4UI, 32UI, 0UI, 0UI, 0UI, 0UI, 3UI, 52UI, threads, 4UI, 112UI, modules, 6UI, 168UI, exception, 5UI, 20UI, exception + 168UI}
                w.Write(d)
            Next
            ' The write order must match the RVAs computed above: context, then stack, then the
            ' name's length and its bytes.
            w.Write(context) : w.Write(stack) : w.Write(CUInt(moduleName.Length)) : w.Write(moduleName)
            ' Thread 7 is the thread the exception record names, so SetScopeFromStoredEvent finds
            ' its context.
            w.Write(1UI) : w.Write(7UI) : w.Write(New Byte(19) {}) : w.Write(CULng(StackBase)) : w.Write(256UI) : w.Write(stackRva) : w.Write(716UI) : w.Write(contextRva)
            ' With base 0x400000 and size 0x200000, every test address falls inside game.exe, for
            ' example 0x401340 as game.exe+0x1340.
            w.Write(1UI) : w.Write(&H400000UL) : w.Write(&H200000UI) : w.Write(0UL) : w.Write(nameRva) : w.Write(New Byte(83) {})
            w.Write(7UI) : w.Write(0UI) : w.Write(&HC0000005UI) : w.Write(0UI) : w.Write(0UL) : w.Write(&H4013A4UL) : w.Write(2UI) : w.Write(0UI)
            ' Parameter 0 is 0, which .exr reports as a read, and parameter 1 is the address 0x10.
            ' Thirteen zero slots pad the array to the fixed 15.
            w.Write(0UL) : w.Write(&H10UL) : w.Write(New Byte(13 * 8 - 1) {}) : w.Write(716UI) : w.Write(contextRva)
            ' The memory list describes the same stack range that the thread list already adds to
            ' MiniDump.Memory.
            w.Write(1UI) : w.Write(CULng(StackBase)) : w.Write(256UI) : w.Write(stackRva)
        End Using
        Return Path.GetFullPath(name)
    End Function

    <Fact>
    Public Sub AnalysingADumpShowsTheNamedTrace()
        Dim form = NewForm(), dump = WriteDump("crash.dmp")
        Invoke(form, "AnalyseDump", dump)
        Dim trace As String = Control(form, "RTBStackTrace").Text
        Assert.Contains("c0000005 (Access violation)", trace)
        ' 0x4013A4 minus 0x24 is 0x401380, and 0x401150 minus 0x50 is 0x401100. Those function
        ' starts come from the function list the form loads.
        Assert.Contains("Character::Update+0x24", trace)
        Assert.Contains("Game::Run+0x50", trace)
        Assert.Equal(dump, Control(form, "TxtDumpPath").Text)
        Assert.StartsWith("Symbols loaded in ", Control(form, "LblStatus").Text)
        Assert.Equal(4, Control(form, "ToolStripProgress").Maximum)
        Assert.True(Control(form, "BtnBrowse").Enabled AndAlso Control(form, "CBIncludeFun").Enabled)
    End Sub

    <Fact>
    Public Sub IncludeFunNamesTheFunFrameOnlyWhenChecked()
        ' When checked, 0x401340 is named as 0x401300+0x40. When unchecked, it falls back to the
        ' module name, where 0x401340 minus 0x400000 gives 0x1340.
        For Each include In {True, False}
            Dim form = NewForm()
            Control(form, "CBIncludeFun").Checked = include
            Invoke(form, "AnalyseDump", WriteDump("crash.dmp"))
            Dim trace As String = Control(form, "RTBStackTrace").Text
            Assert.Equal(include, trace.Contains("FUN_00401300+0x40"))
            Assert.Equal(Not include, trace.Contains("game.exe+0x1340"))
            Assert.Equal(4, Control(form, "ToolStripProgress").Value)
        Next
    End Sub

    <Fact>
    Public Sub FunctionListIsWrittenOnFirstRunAndKeptAfter()
        Dim form = NewForm(), dump = WriteDump("crash.dmp")
        Invoke(form, "AnalyseDump", dump)
        ' The first run writes the embedded resource into the empty folder. The second run must
        ' read the edited file and leave it unchanged.
        Assert.Equal(Program.GetType("SHARCrashAnalyzer.My.Resources.Resources").GetProperty("shar_functions", Any).GetValue(Nothing), File.ReadAllText("shar_functions.csv"))
        ' 0x4013A4 minus 0x401380 is 0x24, so the crash address gets this single row's name.
        Dim own = "Index,Address,Signature,Size,Name" & vbLf & "0,00401380,x,384,OwnName" & vbLf
        File.WriteAllText("shar_functions.csv", own)
        Invoke(form, "AnalyseDump", dump)
        Assert.Contains("OwnName+0x24", Control(form, "RTBStackTrace").Text)
        Assert.Equal(own, File.ReadAllText("shar_functions.csv"))
    End Sub

    <Fact>
    Public Sub DropAcceptsDumpsAndAnalysesTheFirstOnly()
        Dim form = NewForm(), first = WriteDump("first.DMP"), second = WriteDump("second.dmp")
        Dim browse = Control(form, "BtnBrowse")
        Dim drop = Function(files As String()) New DragEventArgs(New DataObject("FileNameW", files), 0, 0, 0, DragDropEffects.All, DragDropEffects.None)
        Dim enter = Function(files As String()) As DragDropEffects
                        Dim e = drop(files)
                        Invoke(form, "OnDragEnter", e)
                        Return e.Effect
                    End Function
        ' An enter is accepted if any file in the list is a dump, even in an upper-case .DMP.
        Assert.Equal(DragDropEffects.Copy, enter({"notes.txt", first}))
        Assert.Equal(DragDropEffects.None, enter({"notes.txt"}))
        browse.Enabled = False
        ' With BtnBrowse disabled, even a valid dump is refused.
        Assert.Equal(DragDropEffects.None, enter({first}))
        browse.Enabled = True

        Dim analysed As New Concurrent.ConcurrentQueue(Of String)
        Dim pathBox As TextBox = Control(form, "TxtDumpPath")
        ' Each change of the path box is recorded, which shows which dumps were analysed.
        AddHandler pathBox.TextChanged, Sub() analysed.Enqueue(pathBox.Text)
        Invoke(form, "OnDragDrop", drop({"notes.txt", first, second}))
        ' Analysis after a drop does not finish synchronously. The test waits up to ten seconds
        ' for the path and a re-enabled browse button. The extra half second gives a second
        ' analysis time to show up, if one were started.
        Assert.True(SpinWait.SpinUntil(Function() analysed.Count > 0 AndAlso browse.Enabled, 10000))
        Thread.Sleep(500)
        Assert.Equal({first}, analysed.ToArray())
    End Sub

    <Fact>
    Public Sub OutputCallbackKeepsNormalTextWithCrLf()
        Dim sb As New StringBuilder
        Dim callback As New DebugOutputCallback(sb)
        callback.Output(DEBUG_OUTPUT.ERROR, "error" & vbCr)
        callback.Output(DEBUG_OUTPUT.NORMAL, "a" & vbCr & "b")
        ' Error output is dropped, and the lone CR in normal text becomes CRLF.
        Assert.Equal("a" & vbCrLf & "b", sb.ToString())
    End Sub

    <Fact>
    Public Sub ElapsedTimeShowsMinutesSecondsAndHundredths()
        Dim form As New FrmMain
        Invoke(form, "SetComplete", TimeSpan.FromSeconds(83.456))
        ' 83.456 seconds shows as 01:23.45, so hundredths are cut rather than rounded. At 75
        ' minutes the minutes field reads 75 rather than wrapping into hours.
        Assert.Equal("Symbols loaded in 01:23.45", Control(form, "LblStatus").Text)
        Invoke(form, "SetComplete", TimeSpan.FromMinutes(75))
        Assert.StartsWith("Symbols loaded in 75:", Control(form, "LblStatus").Text)
    End Sub
End Class
