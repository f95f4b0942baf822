Imports System.Xml.Serialization

Partial Public Class Cloud

    Partial Public Class Response_Polling

        ''' <summary>
        ''' BuildXML turns every non-empty property here into a name/value param by reflection, so
        ''' adding a property adds an output param.
        ''' </summary>
        Public Class Polling

            Public Property Command As String
            Public Property ActionURL As String
            Public Property LicenseDate As String
            Public Property TimeStamp As String
            Public Property Message As String

        End Class


    End Class
End Class
