Imports CabineTRACK.Evvero.CoreUI
Imports RenleTro.CabineTRACK.Evvero.Core

''' <summary>
''' Opens the station dialog to add a station to a list of two, then to edit Bay_01, and prints
''' the StationMaster the dialog returns each time.
''' </summary>
Module Program

    <STAThread>
    Sub Main()
        Dim Stations As New List(Of StationMaster) From {
            New StationMaster With {.Name = "Bay_01", .Description = "Loading bay 1", .IPAddress = "192.168.1.21"},
            New StationMaster With {.Name = "Bay_03", .Description = "Loading bay 3", .IPAddress = "192.168.1.23"}}

        Run("Add station", New frmEditStation(Nothing, Stations))
        Run("Edit Bay_01", New frmEditStation(Stations(0), Stations))
    End Sub

    Private Sub Run(ByVal Title As String, ByVal Dialog As frmEditStation)
        Using Dialog
            If Dialog.ShowDialog() = DialogResult.OK Then
                Dim Stn As StationMaster = Dialog.StnConfig
                Console.WriteLine("{0}: Name='{1}' Description='{2}' IPAddress='{3}' ActivationKey='{4}' LicenseKey='{5}'",
                                  Title, Stn.Name, Stn.Description, Stn.IPAddress, Stn.ActivationKey, Stn.LicenseKey)
            Else
                Console.WriteLine("{0}: cancelled", Title)
            End If
        End Using
    End Sub

End Module
