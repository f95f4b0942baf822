Imports System.Xml.Serialization

Partial Public Class Cloud

    Partial Public Class Request

        Public Property requ As Enums.RequestType
        ''' <summary>
        ''' Carries the Base64 AES payload; DoTask turns spaces back into '+' before decoding,
        ''' because URL decoding turns '+' into a space.
        ''' </summary>
        Public Property Data As String
        Public Property SchemeGUID As String
        Public Property EnableTraces As String
        Public Property IsInternalRealod As String

    End Class

End Class
