' Stand-in for the host's progress window (Travcom.Common.Forms.Progress).
Imports System.Windows.Forms

Namespace Travcom.Common.Forms

    Public Class Progress
        Private ReadOnly m_Form As New Form
        Private ReadOnly m_Bar As New ProgressBar With {.Dock = DockStyle.Fill}

        Public Sub New(ByVal caption As String)
            m_Form.Text = caption
            m_Form.Height = 60
            m_Form.Width = 240
            m_Form.TopMost = True
            m_Form.ControlBox = False
            m_Form.StartPosition = FormStartPosition.CenterScreen
            m_Form.Controls.Add(m_Bar)
        End Sub

        ''' <summary>A bar that runs on its own, for work of unknown length.</summary>
        Public Property Continuous As Boolean
            Get
                Return m_Bar.Style = ProgressBarStyle.Marquee
            End Get
            Set(ByVal value As Boolean)
                m_Bar.Style = If(value, ProgressBarStyle.Marquee, ProgressBarStyle.Blocks)
            End Set
        End Property

        Public Sub Show(ByVal modal As Boolean)
            If modal Then m_Form.ShowDialog() Else m_Form.Show()
            Application.DoEvents()
        End Sub

        Public Sub Close()
            m_Form.Close()
        End Sub
    End Class

End Namespace
