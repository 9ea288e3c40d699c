''' <summary>
''' Base form that adds a light gray footer strip along the bottom edge of every derived form,
''' holding a contact link that opens through the shell. The strip is built in the protected
''' constructor, which runs before a derived form's own constructor body, and nothing else
''' touches it afterwards.
''' </summary>
Public Class BrandedForm
    Inherits Form

    ''' <summary>
    ''' Protected, so the form is only created through a derived class, and each instance gets
    ''' exactly one footer.
    ''' </summary>
    Protected Sub New()
        ' Inject footer when the form is created
        InitializeFooter()
    End Sub

    Private Sub InitializeFooter()
        ' Create the footer panel
        Dim footerPanel As New Panel With {
            .Dock = DockStyle.Bottom,
            .Height = 26,
            .BackColor = Color.FromArgb(245, 245, 245), ' Very light gray
            .Padding = New Padding(8, 0, 8, 0)
        }

        ' Add a top border line to the panel
        AddHandler footerPanel.Paint, Sub(s, e)
                                          ' Draws a one-pixel separator across the panel's
                                          ' full current width each time the panel paints.
                                          Using separatorPen As New Pen(Color.FromArgb(215, 215, 215))
                                              e.Graphics.DrawLine(separatorPen, 0, 0, footerPanel.Width, 0)
                                          End Using
                                      End Sub

        ' Create the clickable LinkLabel
        Dim footerLink As New LinkLabel With {
            .Text = "RALVINEX Technologies, Springfield | info@evvotix.example",
            .Dock = DockStyle.Fill,
            .TextAlign = ContentAlignment.MiddleLeft,
            .Font = New Font("Segoe UI", 8.25F, FontStyle.Regular),
            .LinkColor = Color.FromArgb(0, 70, 150),
            .ActiveLinkColor = Color.FromArgb(0, 102, 204),
            .VisitedLinkColor = Color.FromArgb(0, 70, 150),
            .LinkBehavior = LinkBehavior.HoverUnderline
        }

        ' Associate the clickable email string in the LinkLabel to open default mailing viewer
        Dim emailStr As String = "info@evvotix.example"
        ' Only the address substring becomes clickable: the default link covering the whole
        ' label is replaced by one spanning that substring, with the mailto target as its
        ' LinkData. If the substring is not found, the whole text stays linked with no data,
        ' so a click does nothing.
        Dim emailIndex As Integer = footerLink.Text.IndexOf(emailStr)
        If emailIndex >= 0 Then
            footerLink.Links.Clear()
            footerLink.Links.Add(emailIndex, emailStr.Length, "mailto:info@evvotix.example")
        End If

        ' A failure to start the default mail handler is swallowed, so a click never surfaces
        ' an error.
        AddHandler footerLink.LinkClicked, Sub(sender, e)
                                               Try
                                                   Dim url As String = e.Link.LinkData?.ToString()
                                                   If Not String.IsNullOrEmpty(url) Then
                                                       Process.Start(New ProcessStartInfo() With {.FileName = url, .UseShellExecute = True})
                                                   End If
                                               Catch ex As Exception
                                               End Try
                                           End Sub

        ' Add the link to the footer panel, and footer panel to the Form's control collection
        footerPanel.Controls.Add(footerLink)
        Me.Controls.Add(footerPanel)
    End Sub

End Class
