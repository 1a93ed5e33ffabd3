' Stand-in for the host's callback to its user, on a console: MsgBox prints the prompt and reads
' an answer, Notify prints the progress step.
Imports System.IO
Imports Mellaria.SAF.SAFTypeLibNET

Namespace Mellaria.SAF.SAFHost

    Public Class ConsoleCallback
        Implements ISAFCallback

        Private ReadOnly mIn As TextReader
        Private ReadOnly mOut As TextWriter

        Public Sub New(Optional Input As TextReader = Nothing, Optional Output As TextWriter = Nothing)
            mIn = If(Input, Console.In)
            mOut = If(Output, Console.Out)
        End Sub

        ' y or yes answers Yes; anything else, or the end of input, No.
        Public Function MsgBox(ID As Integer, Prompt As String, Style As SAFMsgBoxStyle, Title As String, HelpFile As String, HelpContext As Integer) As SAFMsgBoxResult Implements ISAFCallback.MsgBox
            mOut.WriteLine(Prompt & If((Style And SAFMsgBoxStyle.vbYesNo) = SAFMsgBoxStyle.vbYesNo, " [y/n]", ""))
            Dim sAnswer = If(mIn.ReadLine(), "").Trim().ToLowerInvariant()
            Return If(sAnswer = "y" OrElse sAnswer = "yes", SAFMsgBoxResult.vbYes, SAFMsgBoxResult.vbNo)
        End Function

        Public Sub Notify(ID As Integer, Notify As enuSAFNotifies, Text As String, Value As Object) Implements ISAFCallback.Notify
            mOut.WriteLine(If(Notify = enuSAFNotifies.safNotifyProgress, "Progress: " & CStr(Value) & " steps", "Progress: step done"))
        End Sub

    End Class

End Namespace
