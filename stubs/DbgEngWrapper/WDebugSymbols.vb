' Stand-in for the Windows debugger engine: the symbol side of a client.
Imports Microsoft.Diagnostics.Runtime.Interop

Public Class WDebugSymbols
    Implements IDisposable
    Private Client As WDebugClient

    Public Shared Widening Operator CType(client As WDebugClient) As WDebugSymbols
        Return New WDebugSymbols With {.Client = client}
    End Operator

    ''' <summary>Makes the thread of the delivered event current, with its context from the thread list.</summary>
    Public Function SetScopeFromStoredEvent() As Integer
        If Not Client.EventDelivered OrElse Not Client.Dump.Threads.ContainsKey(Client.Dump.ExceptionThread) Then Return WDebugClient.E_FAIL
        Client.Context = Client.Dump.Threads(Client.Dump.ExceptionThread)
        Return 0
    End Function

    Public Function AddSyntheticSymbolWide(offset As ULong, size As UInteger, name As String, flags As DEBUG_ADDSYNTHSYM, id As DEBUG_MODULE_AND_ID) As Integer
        Client.Symbols.Add(Tuple.Create(offset, size, name))
        Return 0
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Client = Nothing
    End Sub
End Class
