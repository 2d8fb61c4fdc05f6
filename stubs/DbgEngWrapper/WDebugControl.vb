' Stand-in for the Windows debugger engine: the control side of a client, which delivers the dump's
' event and runs the commands .exr -1, .ecxr, k and kd on the dump.
Imports System.Text
Imports Microsoft.Diagnostics.Runtime.Interop

Public Class WDebugControl
    Implements IDisposable
    Private Const MaxLines As Integer = 32
    Private Client As WDebugClient

    Public Shared Widening Operator CType(client As WDebugClient) As WDebugControl
        Return New WDebugControl With {.Client = client}
    End Operator

    Public Function WaitForEvent(flags As DEBUG_WAIT, timeout As UInteger) As Integer
        If Client.Dump Is Nothing Then Return WDebugClient.E_FAIL
        Client.EventDelivered = True
        Return 0
    End Function

    ''' <summary>
    ''' Here outputControl and flags are ignored, and only the four exact commands below are
    ''' recognised. The real engine honours the output control and runs any debugger command.
    ''' </summary>
    Public Function ExecuteWide(outputControl As DEBUG_OUTCTL, command As String, flags As DEBUG_EXECUTE) As Integer
        Dim d = Client.Dump
        Dim text As New StringBuilder
        Select Case command.Trim()
            Case ".exr -1"
                Dim p = d.ExceptionParameters
                text.AppendLine($"ExceptionAddress: {d.ExceptionAddress:x8} ({Client.Name(d.ExceptionAddress)})")
                text.AppendLine($"   ExceptionCode: {d.ExceptionCode:x8}{If(d.ExceptionCode = &HC0000005UI, " (Access violation)", "")}")
                text.AppendLine($"  ExceptionFlags: {d.ExceptionFlags:x8}")
                text.AppendLine($"NumberParameters: {p.Length}")
                For i = 0 To p.Length - 1
                    text.AppendLine($"   Parameter[{i}]: {p(i):x8}")
                Next
                If d.ExceptionCode = &HC0000005UI AndAlso p.Length >= 2 Then text.AppendLine($"Attempt to {If(p(0) = 0, "read from", "write to")} address {p(1):x8}")
            Case ".ecxr"
                Client.Context = d.ExceptionContext
                text.AppendLine($"eax={Reg(&HB0):x8} ebx={Reg(&HA4):x8} ecx={Reg(&HAC):x8} edx={Reg(&HA8):x8} esi={Reg(&HA0):x8} edi={Reg(&H9C):x8}")
                text.AppendLine($"eip={Reg(&HB8):x8} esp={Reg(&HC4):x8} ebp={Reg(&HB4):x8} efl={Reg(&HC0):x8}")
                text.AppendLine(Client.Name(Reg(&HB8)) & ":")
            Case "k"
                text.AppendLine("ChildEBP RetAddr")
                For Each f In Walk(0, 0, 0)
                    text.AppendLine($"{f.FrameOffset:x8} {f.ReturnOffset:x8} {Client.Name(f.InstructionOffset)}")
                Next
            Case "kd"
                Dim address As ULong = Reg(&HC4)
                For n = 1 To MaxLines
                    Dim value = d.Dword(address)
                    If value Is Nothing Then Exit For
                    text.AppendLine($"{address:x8}  {value:x8} {Client.Name(value.Value)}")
                    address += 4UL
                Next
            Case Else
                Client.Output(DEBUG_OUTPUT.ERROR, $"Unknown command '{command}'" & vbLf)
                Return WDebugClient.E_FAIL
        End Select
        Client.Output(DEBUG_OUTPUT.NORMAL, text.ToString())
        Return 0
    End Function

    ''' <summary>
    ''' This stub builds frames only from the EBP chain through captured memory and does not report
    ''' how many frames it filled. The real engine also uses unwind and symbol data, and it returns
    ''' the filled count.
    ''' </summary>
    Public Function GetStackTraceEx(frameOffset As ULong, stackOffset As ULong, instructionOffset As ULong, framesSize As Integer, frames As DEBUG_STACK_FRAME_EX()) As Integer
        Dim walked = Walk(frameOffset, stackOffset, instructionOffset)
        For i = 0 To Math.Min(walked.Count, Math.Min(framesSize, frames.Length)) - 1
            frames(i) = walked(i)
        Next
        Return 0
    End Function

    ''' <summary>Follows the EBP chain from the given offsets (0: the current context's) through the
    ''' dump's memory, until it leaves the captured memory, reaches 0 or has MaxLines frames.</summary>
    Private Function Walk(ebp As ULong, esp As ULong, eip As ULong) As List(Of DEBUG_STACK_FRAME_EX)
        Walk = New List(Of DEBUG_STACK_FRAME_EX)
        If ebp = 0 Then ebp = Reg(&HB4)
        If esp = 0 Then esp = Reg(&HC4)
        If eip = 0 Then eip = Reg(&HB8)
        While ebp <> 0 AndAlso Walk.Count < MaxLines
            Dim caller = Client.Dump.Dword(ebp), ret = Client.Dump.Dword(ebp + 4UL)
            If caller Is Nothing OrElse ret Is Nothing Then Exit While
            Walk.Add(New DEBUG_STACK_FRAME_EX With {.InstructionOffset = eip, .ReturnOffset = ret.Value, .FrameOffset = ebp, .StackOffset = esp, .FrameNumber = CUInt(Walk.Count)})
            eip = ret.Value
            esp = ebp + 8UL
            ebp = caller.Value
        End While
    End Function

    Private Function Reg(offset As Integer) As UInteger
        Return BitConverter.ToUInt32(Client.Context, offset)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Client = Nothing
    End Sub
End Class
