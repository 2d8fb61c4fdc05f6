' Stand-in for the Windows debugger engine: a client holds one opened dump, its synthetic symbols,
' the current register context and the attached output callbacks.
Imports Microsoft.Diagnostics.Runtime.Interop

Public Interface IDebugOutputCallbacksImp
    Function Output(Mask As DEBUG_OUTPUT, Text As String) As Integer
End Interface

Public Class WDebugClient
    Implements IDisposable
    Friend Const E_FAIL As Integer = &H80004005
    Friend Dump As MiniDump
    Friend EventDelivered As Boolean
    Friend Context As Byte()
    Friend Callbacks As IDebugOutputCallbacksImp
    Friend ReadOnly Symbols As New List(Of Tuple(Of ULong, UInteger, String))

    ''' <summary>
    ''' The interface id is ignored and a client is always returned, whereas the real DebugCreate
    ''' creates the interface that the id asks for.
    ''' </summary>
    Public Shared Function DebugCreate(interfaceId As Guid, ByRef client As WDebugClient) As Integer
        client = New WDebugClient
        Return 0
    End Function

    Public Function OpenDumpFileWide(fileName As String, fileHandle As ULong) As Integer
        Dump = New MiniDump(fileName)
        Return 0
    End Function

    Public Function SetOutputCallbacksWide(callbacks As IDebugOutputCallbacksImp) As Integer
        Me.Callbacks = callbacks
        Return 0
    End Function

    Friend Sub Output(mask As DEBUG_OUTPUT, text As String)
        If Callbacks IsNot Nothing Then Callbacks.Output(mask, text)
    End Sub

    ''' <summary>name+0xN from the synthetic symbols, else module+0xN, else "".</summary>
    Friend Function Name(address As ULong) As String
        For Each s In Symbols
            If address >= s.Item1 AndAlso address < s.Item1 + s.Item2 Then Return s.Item3 & If(address = s.Item1, "", "+0x" & (address - s.Item1).ToString("x"))
        Next
        For Each m In Dump.Modules
            If address >= m.Item1 AndAlso address < m.Item1 + m.Item2 Then Return m.Item3.Substring(m.Item3.LastIndexOf("\"c) + 1) & "+0x" & (address - m.Item1).ToString("x")
        Next
        Return ""
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dump = Nothing
        Callbacks = Nothing
        Symbols.Clear()
    End Sub
End Class
