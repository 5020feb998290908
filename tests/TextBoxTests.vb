''' <summary>
''' Checks cntrlTextBox: Text reads empty while the box holds only its placeholder, and Blink shows
''' a colour for a while and then gives the back colour back.
''' </summary>
Public Class TextBoxTests

    <Fact>
    Public Sub TextReadsEmptyWhileTheBoxHoldsOnlyItsPlaceholder()
        Using tBox As New cntrlTextBox With {.PlaceHolder = "Username"}
            tBox.Text = "Username"
            Assert.Equal("", tBox.Text)
            tBox.Text = "ann"
            Assert.Equal("ann", tBox.Text)
        End Using
    End Sub

    <Fact>
    Public Sub BlinkGivesTheBackColourBackAfterItsTicks()
        Using tForm As New Form, tBox As New cntrlTextBox
            tForm.Controls.Add(tBox)
            tForm.Show()
            Dim tSaved As Color = tBox.TextBox1.BackColor
            Dim tBlinked As Boolean = False

            tBox.Blink(Color.Red)
            Dim tEnd As Date = Now.AddSeconds(2)
            ' Messages are pumped for 2 s so the control's timer can tick. Red must be seen at
            ' least once, and the saved colour must be back at the end.
            Do While Now < tEnd
                Application.DoEvents()
                tBlinked = tBlinked OrElse tBox.TextBox1.BackColor = Color.Red
            Loop

            Assert.True(tBlinked)
            Assert.Equal(tSaved, tBox.TextBox1.BackColor)
        End Using
    End Sub

End Class
