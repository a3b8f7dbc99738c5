' Edits the shared configuration in place through data binding: the DataContext is
' GlobalConfiguration.Current, so adding, removing and default-marking profiles change the live
' collection at once, and only Save writes them out. The stored proxy password is never loaded
' into the PasswordBox; a mask is shown when one exists, and the typed value replaces the stored
' one only on save with the override box checked.
Imports System.Windows
Imports SOLDEREX.RPA.LIB.SCHEMAS

Public Class GlobalOrchConfigWindow
    Public Sub New()
        InitializeComponent()
        Me.DataContext = GlobalConfiguration.Current
        If Not GlobalConfiguration.Current.Proxy.SecurePassword Is Nothing AndAlso GlobalConfiguration.Current.Proxy.SecurePassword.Length > 0 Then
            txtPassword.Password = "********"
        End If
    End Sub

    Private Sub BtnDelete_Click(sender As Object, e As RoutedEventArgs)
        Try
            Dim answer = MessageBox.Show("Would you like to remove?", "Confirmation", MessageBoxButton.YesNo, MessageBoxImage.Question)
            If answer <> MessageBoxResult.Yes Then Exit Sub
            ' The sender is late-bound: the clicked button's DataContext is taken as the row's
            ' profile, then matched by ID in the live collection and removed.
            Dim rowProfile = sender.DataContext
            If Not rowProfile Is Nothing Then
                Dim profile = GlobalConfiguration.Current.OrchestratorProfiles.Where(Function(p) p.ID = rowProfile.ID).FirstOrDefault
                If Not profile Is Nothing Then
                    GlobalConfiguration.Current.OrchestratorProfiles.Remove(profile)
                End If
            End If
        Catch ex As Exception
            MessageBox.Show(Me, "An error while removing selected profile. " & ex.Message, "ERROR", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub BtnAdd_Click(sender As Object, e As RoutedEventArgs)
        Try
            ' Each new profile gets a fresh GUID as its ID, which Delete and the default check use
            ' to find it.
            GlobalConfiguration.Current.OrchestratorProfiles.Add(New OrchestratorProfile() With {.ID = Guid.NewGuid.ToString, .Name = "Orchestrator", .Url = "http://orchestrator"})
        Catch ex As Exception
            MessageBox.Show(Me, "An error while creating a profile. " & ex.Message, "ERROR", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub btnSave_Click(sender As Object, e As RoutedEventArgs) Handles btnSave.Click
        Try
            If chkOverridePassword.IsChecked Then
                GlobalConfiguration.Current.Proxy.SecurePassword = txtPassword.SecurePassword
            End If
            ' If Save throws, Close is skipped, so the window stays open and shows the error.
            GlobalConfiguration.Current.Save()
            Me.Close()
        Catch ex As Exception
            MessageBox.Show(Me, "An error while saving changes. " & ex.Message, "Error", MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Private Sub btnClose_Click(sender As Object, e As RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Clears IsSelected on every profile except the one selected in the list, then raises
    ''' SelectedOrchestratorProfile so bindings re-read it; with profiles A, B and C and B selected,
    ''' A and C end up unselected and B is left as it is.
    ''' </summary>
    Private Sub ChkMarkAsDefault_Checked(sender As Object, e As RoutedEventArgs) Handles chkMarkAsDefault.Checked
        If chkMarkAsDefault.IsChecked AndAlso Not lstProfiles.SelectedItem Is Nothing Then
            Dim profile = GlobalConfiguration.Current.OrchestratorProfiles.Where(Function(p) p.ID = lstProfiles.SelectedItem.ID).FirstOrDefault
            If Not profile Is Nothing Then
                For Each p In GlobalConfiguration.Current.OrchestratorProfiles
                    If p.ID <> profile.ID Then
                        p.IsSelected = False
                    End If
                Next
                GlobalConfiguration.Current.NotifyChanged("SelectedOrchestratorProfile")
            End If
        End If
    End Sub
End Class
