Partial Class DataSet1
    Partial Class wTmp_Righe_RicevuteDataTable

        ''' <summary>
        ''' Handles the typed table's RowChanging event, and the body takes no action on any row.
        ''' </summary>
        Private Sub wTmp_Righe_RicevuteDataTable_wTmp_Righe_RicevuteRowChanging(ByVal sender As System.Object, ByVal e As wTmp_Righe_RicevuteRowChangeEvent) Handles Me.wTmp_Righe_RicevuteRowChanging

        End Sub

    End Class
End Class
