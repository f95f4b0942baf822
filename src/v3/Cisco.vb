Namespace Global.AutoprovLibs.v3

    Public Class Cisco

        ''' <summary>
        ''' Whether the scheme is a Cisco MIAuCSTA one, as the scheme table says.
        ''' </summary>
        Public Function IsCiscoMIAuCSTA(schemeGUID As String) As Boolean
            Return HelpersAutoprov.DB.Read("SELECT guid FROM schemes WHERE guid = @p0 AND cisco_miaucsta = 1", schemeGUID).Rows.Count > 0
        End Function

    End Class

End Namespace
