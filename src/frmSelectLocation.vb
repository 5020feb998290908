Imports ZalreLix.XNetSimple

Public Class frmSelectLocation

    ''' <summary>
    ''' Must be filled before the form loads, because Load copies it into the list and shows each
    ''' entry's Name.
    ''' </summary>
    Public Locations As List(Of XNetSimpleLoginManager.LocationDataModel)
    Public SelectedLocation As XNetSimpleLoginManager.LocationDataModel

    Private Sub frmSelectLocation_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lstLocations.DisplayMember = "Name"
        lstLocations.Items.AddRange(Locations.ToArray())
    End Sub

    Private Sub cmdOK_Click(sender As Object, e As EventArgs) Handles cmdOK.Click
        ' Stays Nothing when the form is closed without OK, or when OK is clicked with no row
        ' selected.
        SelectedLocation = lstLocations.SelectedItem
        Me.Close()
    End Sub

End Class
