Imports System.IO
Imports System.Text
Imports SerialPortSample3_VB
Imports SerialPortSamples.Tests
Imports Xunit

Public Class Form1Tests
    Private Shared ReadOnly ShiftJis As Encoding = Encoding.GetEncoding("Shift_JIS")

    Private Shared Function Frame(ByVal text As String) As Byte()
        Dim body As Byte() = ShiftJis.GetBytes(text)
        ' Two-byte length prefix in BitConverter's byte order, then the body; "こんにちは" is five
        ' two-byte characters, so 10 body bytes plus 2 gives the 12 read below.
        Return BitConverter.GetBytes(CShort(body.Length)).Concat(body).ToArray()
    End Function

    <Fact>
    Public Sub SendWritesALengthFramedMessageAndABlankOneNothing()
        Using pair As New SerialPair("COM1")
            ' Relative paths the form resolves now point into the pair's folder.
            Environment.CurrentDirectory = pair.Folder
            Using form As New Form1()
                form.Show()
                ' A whitespace-only send must write nothing, so the 12 bytes read are exactly the
                ' second frame and the chat holds one line.
                form.txtMessege.Text = "   "
                form.btnSend.PerformClick()
                form.txtMessege.Text = "こんにちは"
                form.btnSend.PerformClick()

                Assert.Equal(Frame("こんにちは"), pair.ReadBytes(12))
                Assert.Equal("自分: こんにちは" & vbCrLf, form.txtChat.Text)
                Assert.Equal("", form.txtMessege.Text)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ReceiveShowsEachFrameOfOneWrite()
        Using pair As New SerialPair("COM1")
            Environment.CurrentDirectory = pair.Folder
            Using form As New Form1()
                form.Show()
                ' Both frames go in one write, so the form must split one read into two messages.
                Dim joined As Byte() = Frame("一つ目").Concat(Frame("two")).ToArray()
                pair.Peer.Write(joined, 0, joined.Length)

                ' On failure xUnit reports the actual chat text.
                Assert.True(SerialPair.WaitFor(Function() form.txtChat.Text = "相手: 一つ目" & vbCrLf & "相手: two" & vbCrLf), form.txtChat.Text)
            End Using
        End Using
    End Sub
End Class
