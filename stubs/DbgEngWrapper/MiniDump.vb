' Stand-in for the Windows debugger engine: reads a minidump of a 32-bit x86 process by its
' documented layout (header, stream directory, thread, module, memory, exception and system streams).
Imports System.Text

Friend Class MiniDump
    Friend ReadOnly Memory As New List(Of Tuple(Of ULong, Byte()))
    Friend ReadOnly Modules As New List(Of Tuple(Of ULong, UInteger, String))
    Friend ReadOnly Threads As New Dictionary(Of UInteger, Byte())
    Friend ExceptionThread, ExceptionCode, ExceptionFlags As UInteger
    Friend ExceptionAddress As ULong
    Friend ExceptionParameters As ULong()
    Friend ExceptionContext As Byte()

    Friend Sub New(path As String)
        Using r As New BinaryReader(File.OpenRead(path))
            If r.BaseStream.Length < 32 OrElse r.ReadUInt32() <> &H504D444DUI Then Throw New InvalidDataException(path & " is not a minidump.")
            r.ReadUInt32()
            Dim count = r.ReadUInt32(), directory = r.ReadUInt32()
            For i = 1UI To count
                r.BaseStream.Position = directory + (i - 1UI) * 12UI
                Dim type = r.ReadUInt32()
                r.ReadUInt32()
                r.BaseStream.Position = r.ReadUInt32()
                Select Case type
                    Case 3 ' ThreadList: id, suspend count, priority class, priority, TEB, stack, context
                        For t = 1UI To r.ReadUInt32()
                            Dim id = r.ReadUInt32()
                            r.ReadBytes(20)
                            Memory.Add(Tuple.Create(r.ReadUInt64(), Block(r, r.ReadUInt32(), r.ReadUInt32())))
                            Threads(id) = Block(r, r.ReadUInt32(), r.ReadUInt32())
                        Next
                    Case 4 ' ModuleList: base, size, checksum, time stamp, name, then 84 bytes unread
                        For m = 1UI To r.ReadUInt32()
                            Dim base = r.ReadUInt64(), size = r.ReadUInt32()
                            r.ReadUInt64()
                            Dim nameRva = r.ReadUInt32()
                            Modules.Add(Tuple.Create(base, size, Encoding.Unicode.GetString(Block(r, BitConverter.ToUInt32(Block(r, 4, nameRva), 0), nameRva + 4UI))))
                            r.ReadBytes(84)
                        Next
                    Case 5 ' MemoryList: start, size, data
                        For m = 1UI To r.ReadUInt32()
                            Memory.Add(Tuple.Create(r.ReadUInt64(), Block(r, r.ReadUInt32(), r.ReadUInt32())))
                        Next
                    Case 6 ' Exception: thread, alignment, code, flags, nested record, address, parameters, context
                        ExceptionThread = r.ReadUInt32()
                        r.ReadUInt32()
                        ExceptionCode = r.ReadUInt32()
                        ExceptionFlags = r.ReadUInt32()
                        r.ReadUInt64()
                        ExceptionAddress = r.ReadUInt64()
                        Dim n = Math.Min(r.ReadUInt32(), 15UI)
                        r.ReadUInt32()
                        ExceptionParameters = Enumerable.Range(0, 15).Select(Function(p) r.ReadUInt64()).ToArray().Take(CInt(n)).ToArray()
                        ExceptionContext = Block(r, r.ReadUInt32(), r.ReadUInt32())
                    Case 7 ' SystemInfo: processor architecture first
                        If r.ReadUInt16() <> 0 Then Throw New InvalidDataException(path & " is not a dump of a 32-bit x86 process.")
                End Select
            Next
        End Using
        If ExceptionContext Is Nothing Then Throw New InvalidDataException(path & " has no exception stream.")
    End Sub

    ''' <summary>Reads size bytes at rva and returns to where the reader was.</summary>
    Private Shared Function Block(r As BinaryReader, size As UInteger, rva As UInteger) As Byte()
        Dim back = r.BaseStream.Position
        r.BaseStream.Position = rva
        Block = r.ReadBytes(CInt(size))
        r.BaseStream.Position = back
    End Function

    ''' <summary>The dword at address, or Nothing where the dump didn't capture it.</summary>
    Friend Function Dword(address As ULong) As UInteger?
        For Each m In Memory
            If address >= m.Item1 AndAlso address + 4UL <= m.Item1 + CULng(m.Item2.Length) Then Return BitConverter.ToUInt32(m.Item2, CInt(address - m.Item1))
        Next
        Return Nothing
    End Function
End Class
