Imports System.Xml.Serialization

Partial Public Class Cloud

    Partial Public Class Response_Autoconfig

        Partial Public Class Autoconfig

            ''' <summary>
            ''' BuildXML copies each entry here as a name/value param. When
            ''' autoConfigParamsAreXmlFormatted is set, only the first entry's Value is encrypted
            ''' and sent as the payload.
            ''' </summary>
            Public Property Params As New List(Of Param)
            Public Property ActionURL As String
            Public Property LicenseDate As String
            Public Property TimeStamp As String
            Public Property Message As String

            Partial Public Class Param
                Public Property Name As String
                Public Property Value As String
            End Class

        End Class

    End Class
End Class
