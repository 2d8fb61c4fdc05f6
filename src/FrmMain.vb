' Loads a crash dump into the debugger engine on a worker thread, adds synthetic symbols from a
' CSV of function addresses, runs exception and stack commands, and shows their captured text. The
' form load, browse, and drag-drop paths all start AnalyseDump on a new thread. AnalyseDump
' reaches controls only through the Set helpers, which re-invoke themselves on the UI thread.
' While a run is active, the browse button and checkbox are disabled, and the drag handlers read
' BtnBrowse.Enabled as the not-busy signal. The engine session must open the dump, wait for its
' stored event, set scope, add symbols, and only then execute commands.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Microsoft.Diagnostics.Runtime.Interop
Imports DbgEngWrapper

Public Class FrmMain
    ''' <summary>
    ''' All three refer to one engine session created per analysis; ctrl and symbs are assigned from
    ''' client, and all are disposed in the Finally.
    ''' </summary>
    Dim client As WDebugClient = Nothing
    Dim ctrl As WDebugControl
    Dim symbs As WDebugSymbols

    WithEvents CBIncludeFun As CheckBox
    ''' <summary>
    ''' Read by the worker for every CSV row; the checkbox is disabled during a run, so the value
    ''' stays fixed for that run.
    ''' </summary>
    Dim IncludeFUN As Boolean = False

    Private Delegate Sub SetEnabledDelegate(ctrl As Control, enabled As Boolean)
    Private Delegate Sub SetTextDelegate(ctrl As Control, text As String)
    Private Delegate Sub SetProgressDelegate(value As Integer, minimum As Integer, maximum As Integer)
    Private Delegate Sub SetCompleteDelegate(ts As TimeSpan)

    Private Sub FrmMain_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim assemblyPath = Path.GetDirectoryName(Assembly.GetEntryAssembly().Location())
        ' Moving to the executable's folder lets the relative "shar_functions.csv" path resolve
        ' beside the program.
        Directory.SetCurrentDirectory(assemblyPath)

        CBIncludeFun = New CheckBox With {
            .Text = "Include FUN",
            .Checked = IncludeFUN
        }
        Dim CBIFToolStripItem As New ToolStripControlHost(CBIncludeFun)
        StatusStrip1.Items.Add(New ToolStripSeparator)
        StatusStrip1.Items.Add(CBIFToolStripItem)

        ' The first command-line argument is treated as a dump path and analysed straight away,
        ' like a dropped file.
        If My.Application.CommandLineArgs.Count > 0 Then
            Dim an As New Threading.Thread(AddressOf AnalyseDump)
            an.Start(My.Application.CommandLineArgs(0))
        End If
    End Sub

    Private Sub BtnBrowse_Click(sender As Object, e As EventArgs) Handles BtnBrowse.Click
        Using fd As New OpenFileDialog With {
            .CheckFileExists = True,
            .CheckPathExists = True,
            .Filter = "Crash Dumps (*.dmp)|*.dmp",
            .Multiselect = False,
            .Title = "Open SHAR crash dump"
        }

            ' With an empty path box, the dialog starts in the mod launcher's Crashes folder under
            ' Documents; otherwise it opens the folder of the last dump.
            fd.InitialDirectory = If(String.IsNullOrWhiteSpace(TxtDumpPath.Text), Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "My Games\Meldara' Simpsons Hit & Run Mod Launcher\Crashes"), Path.GetDirectoryName(TxtDumpPath.Text))

            If fd.ShowDialog() = DialogResult.OK Then
                Dim an As New Threading.Thread(AddressOf AnalyseDump)
                an.Start(fd.FileName)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Called from the worker thread, it re-invokes itself synchronously on the control's thread,
    ''' where the second branch runs.
    ''' </summary>
    Private Sub SetEnabled(ctrl As Control, enabled As Boolean)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New SetEnabledDelegate(AddressOf SetEnabled), New Object() {ctrl, enabled})
        Else
            ctrl.Enabled = enabled
        End If
    End Sub

    Private Sub SetText(ctrl As Control, text As String)
        If ctrl.InvokeRequired Then
            ctrl.Invoke(New SetTextDelegate(AddressOf SetText), New Object() {ctrl, text})
        Else
            ctrl.Text = text
        End If
    End Sub

    ''' <summary>
    ''' Minimum and Maximum are set before Value, so the value is checked against the current row
    ''' count's range.
    ''' </summary>
    Private Sub SetProgress(value As Integer, minimum As Integer, maximum As Integer)
        If StatusStrip1.InvokeRequired Then
            StatusStrip1.Invoke(New SetProgressDelegate(AddressOf SetProgress), New Object() {value, minimum, maximum})
        Else
            LblStatus.Text = "Loading symbols (" & value & "/" & maximum & ")..."
            ToolStripProgress.Minimum = minimum
            ToolStripProgress.Maximum = maximum
            ToolStripProgress.Value = value
        End If
    End Sub

    Private Sub SetComplete(ts As TimeSpan)

        If StatusStrip1.InvokeRequired Then
            StatusStrip1.Invoke(New SetCompleteDelegate(AddressOf SetComplete), New Object() {ts})
        Else
            ' Hundredths come from Milliseconds \ 10, so 83.456 s shows as "01:23.45". Minutes are
            ' floored totals, so 75 minutes prints 75.
            LblStatus.Text = String.Format("Symbols loaded in {0:00}:{1:00}.{2:00}", Math.Floor(ts.TotalMinutes), ts.Seconds, ts.Milliseconds \ 10)
        End If
    End Sub

    ''' <summary>
    ''' Runs on a worker thread; only the message boxes touch the UI directly.
    ''' </summary>
    Private Sub AnalyseDump(filePath As String)
        ' A missing file returns before any control is disabled, so nothing needs restoring.
        If Not File.Exists(filePath) Then
            MessageBox.Show("Error reading crash dump:" + Environment.NewLine + "File path """ & filePath & """ not found." _
                            , "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        Try
            SetEnabled(BtnBrowse, False)
            SetEnabled(CBIncludeFun, False)

            SetText(TxtDumpPath, filePath)
            SetText(RTBStackTrace, "Loading symbols...")

            WDebugClient.DebugCreate(Nothing, client)
            ctrl = client
            symbs = client

            client.OpenDumpFileWide(filePath, 0UL)
            ' An infinite wait returns once the dump's stored event is available; scope can only
            ' be taken from that event afterwards.
            ctrl.WaitForEvent(DEBUG_WAIT.DEFAULT, UInteger.MaxValue)

            ' Points later commands at the context captured with the crash.
            symbs.SetScopeFromStoredEvent()

            ' The CSV is extracted from resources only when absent, so an edited copy beside the
            ' executable is kept.
            If Not File.Exists("shar_functions.csv") Then
                File.WriteAllText("shar_functions.csv", My.Resources.shar_functions)
            End If


            ' Line count minus the header row; for example, 1001 lines give 1000 steps.
            Dim total = File.ReadAllLines("shar_functions.csv").Length - 1
            Dim sw As New Stopwatch
            sw.Start()
            SetProgress(0, 0, total)
            Dim curr = 0

            Using tfp As New Microsoft.VisualBasic.FileIO.TextFieldParser("shar_functions.csv")
                tfp.Delimiters = {","}
                tfp.HasFieldsEnclosedInQuotes = True

                tfp.ReadFields() ' read the first line to skip the headers


                While Not tfp.EndOfData
                    ' Column 1 holds bare hex digits, so "00401000" becomes 0x401000. Column 3
                    ' holds a decimal size and column 4 the name; a parse failure ends the run
                    ' through the general Catch.
                    Dim fields As String() = tfp.ReadFields()

                    ' skip the unnamed FUN_ symbols unless they are included
                    If IncludeFUN OrElse (Not fields(4).StartsWith("FUN_")) Then


                        '   AddSyntheticSymbol(
                        '   ULONG64 Offset,
                        '   ULONG Size,
                        '   PCSTR Name,
                        '   ULONG Flags => value 0
                        '   DEBUG_MODULE_AND_ID *Id => value null
                        symbs.AddSyntheticSymbolWide(ULong.Parse(fields(1), Globalization.NumberStyles.HexNumber), UInteger.Parse(fields(3)), fields(4), Nothing, Nothing)
                    End If
                    ' Every data row counts, skipped FUN_ rows included, so curr ends equal to
                    ' total.
                    curr += 1
                    SetProgress(curr, 0, total)
                End While
            End Using


            sw.Stop()
            ' The elapsed time covers only symbol loading, not opening the dump.
            SetComplete(sw.Elapsed)

            Dim sb As New StringBuilder
            ' Installed only after symbols are added, so the builder receives just the command
            ' output below.
            client.SetOutputCallbacksWide(New DebugOutputCallback(sb))
            ' displays the most recent exception record
            ctrl.ExecuteWide(DEBUG_OUTCTL.AMBIENT_TEXT, ".exr -1", DEBUG_EXECUTE.DEFAULT)

            ' switches to the exception context record
            ctrl.ExecuteWide(DEBUG_OUTCTL.AMBIENT_TEXT, ".ecxr", DEBUG_EXECUTE.DEFAULT)
            ' Blank lines separate the sections of output.
            sb.AppendLine()

            ' retrieves the stack trace
            Dim f(6) As DEBUG_STACK_FRAME_EX
            ctrl.GetStackTraceEx(0, 0, 0, 5, f)

            ' "k" lists the call frames, and "kd" dumps raw stack words with symbols.
            ctrl.ExecuteWide(DEBUG_OUTCTL.AMBIENT_TEXT, "k", DEBUG_EXECUTE.DEFAULT)
            sb.AppendLine()

            ctrl.ExecuteWide(DEBUG_OUTCTL.AMBIENT_TEXT, "kd", DEBUG_EXECUTE.DEFAULT)

            ' Detached before the text is shown, so the builder receives nothing further from the
            ' engine.
            client.SetOutputCallbacksWide(Nothing)
            SetText(RTBStackTrace, sb.ToString())
        Catch ex As System.ComponentModel.InvalidAsynchronousStateException
            'Method invoked on disposed control.
        Catch ex As System.ObjectDisposedException

        Catch ex As Exception
            ' Any other failure, including a malformed CSV row, is reported with the full
            ' exception text.
            MessageBox.Show("Error reading crash dump:" + Environment.NewLine + ex.ToString() _
                            , "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            ' The engine session and its dump are released whether or not the analysis succeeded.
            If client IsNot Nothing Then
                ' Each wrapper is disposed, and client is cleared so the next run creates a fresh
                ' session.
                client.Dispose()
                ctrl.Dispose()
                symbs.Dispose()
                client = Nothing
            End If
            ' Errors here are ignored because the form may already be closed.
            Try
                SetEnabled(CBIncludeFun, True)
                SetEnabled(BtnBrowse, True)
            Catch ex As Exception
            End Try
        End Try
    End Sub

    Private Sub CBIncludeFun_CheckedChanged(sender As Object, e As EventArgs) Handles CBIncludeFun.CheckedChanged
        IncludeFUN = CBIncludeFun.Checked
    End Sub

    Private Sub FrmMain_DragEnter(sender As Object, e As DragEventArgs) Handles Me.DragEnter
        ' The "FileNameW" data is the dropped file list; copy is offered only if at least one
        ' entry is a .dmp and no analysis is running.
        If BtnBrowse.Enabled AndAlso e.Data.GetDataPresent("FileNameW") Then
            e.Effect = If(CType(e.Data.GetData("FileNameW"), String()).Any(Function(x As String) Path.GetExtension(x).Equals(".dmp", StringComparison.OrdinalIgnoreCase)), DragDropEffects.Copy, DragDropEffects.None)
            Return
        End If

        e.Effect = DragDropEffects.None
    End Sub

    Private Sub FrmMain_DragDrop(sender As Object, e As DragEventArgs) Handles Me.DragDrop
        If Not BtnBrowse.Enabled Then Return
        ' Only the first .dmp among the dropped files is analysed.
        For Each droppedPath As String In CType(e.Data.GetData("FileNameW"), String())
            If Path.GetExtension(droppedPath).Equals(".dmp", StringComparison.OrdinalIgnoreCase) Then
                Dim an As New Threading.Thread(AddressOf AnalyseDump)
                an.Start(droppedPath)
                Exit For
            End If
        Next
    End Sub
End Class
