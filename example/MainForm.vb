''' <summary>
''' Example host: a form with a KeyCodeBox and a label that shows what the control records.
''' </summary>
Public Class MainForm
    Inherits Form

    Private WithEvents m_oKeyCodeBox As New KeyCodeBox
    Private ReadOnly m_oLabel As New Label

    Public Sub New()
        Text = "KeyCodeBox example"
        ClientSize = New Size(420, 170)
        m_oKeyCodeBox.SetBounds(10, 10, 400, 75)
        m_oLabel.SetBounds(10, 95, 400, 70)
        Controls.Add(m_oKeyCodeBox)
        Controls.Add(m_oLabel)
    End Sub

    Private Sub m_oKeyCodeBox_OnValueChanged(ByVal Sender As Object, ByVal e As KeyCodeBox.OnValueChangedEventArgs) Handles m_oKeyCodeBox.OnValueChanged
        m_oLabel.Text = m_oKeyCodeBox.TextWithKeyCode & vbCrLf & m_oKeyCodeBox.ToHexString()
    End Sub

    <STAThread()> _
    Public Shared Sub Main()
        Application.Run(New MainForm)
    End Sub

End Class
