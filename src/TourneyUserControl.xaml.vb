''' <summary>
''' Offers two commands guarded by confirmation: create a new tournament database, or reset all
''' players' tournament scores. Each one asks through an OK/Cancel message box. Unless Cancel is
''' chosen, it takes the TourneyClass from the control's data context and calls it only when one is
''' set.
''' </summary>
Public Class TourneyUserControl
    Private Tourney As TourneyClass

    Public Sub New()

        InitializeComponent()
    End Sub

    Private Sub CreateTournament()
        Dim Dlg As MsgBoxResult

        Dlg = MsgBox("This will create a new tournament database" + vbCrLf + "Are you sure?", MsgBoxStyle.OkCancel)
        If Dlg <> MsgBoxResult.Cancel Then
            Dim Tourney As TourneyClass = DataContext

            If Tourney IsNot Nothing Then
                Tourney.CreateNewTournament()
            End If
        End If
    End Sub

    Private Sub ResetTournament()
        Dim Dlg As MsgBoxResult

        Dlg = MsgBox("This will reset all players tournament scores" + vbCrLf + "Are you sure?", MsgBoxStyle.OkCancel)
        If Dlg <> MsgBoxResult.Cancel Then
            Dim Tourney As TourneyClass = DataContext

            If Tourney IsNot Nothing Then
                Tourney.ResetTournament()
            End If
        End If
    End Sub

End Class
