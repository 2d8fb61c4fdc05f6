' Gathers debugger engine output into a caller's StringBuilder, keeping only normal-output text;
' FrmMain installs it around its commands, then reads the builder.
Imports DbgEngWrapper
Imports Microsoft.Diagnostics.Runtime.Interop
Imports System.Text

Public Class DebugOutputCallback
    Implements IDebugOutputCallbacksImp
    Private ReadOnly sb As StringBuilder

    Public Sub New(ByRef sb As StringBuilder)
        Me.sb = sb
    End Sub

    Public Function Output(Mask As DEBUG_OUTPUT, Text As String) As Integer Implements IDebugOutputCallbacksImp.Output
        If Mask.HasFlag(DEBUG_OUTPUT.NORMAL) Then
            Text = Text.Replace(vbCr, vbCrLf)

            sb.AppendFormat("{1}", Mask, Text)
        End If
        ' Zero reports success back to the engine.
        Return 0
    End Function
End Class
