' Stand-in for the maker's public helper library HelpersTerziusPublic. It holds only the members that this
' product calls, written from those callers: query parsing, XML building, encrypted serializing of the sync
' payloads and writing the HTTP answer.
Imports System.Reflection
Imports System.Security.Cryptography

Namespace HelpersTerziusPublic

    Public Class Common

        Public Enum Base64Coding
            ASCII
            UTF8
        End Enum

        Public Shared Function StringsEqual(a As String, b As String) As Boolean
            Return String.Equals(If(a, ""), If(b, ""), StringComparison.OrdinalIgnoreCase)
        End Function

        Public Shared Function ArrayToString(items As ArrayList, separator As String) As String
            Return String.Join(separator, items.ToArray())
        End Function

        Public Shared Function Base64Encode(text As String, coding As Base64Coding) As String
            Dim enc As Encoding = If(coding = Base64Coding.UTF8, Encoding.UTF8, Encoding.ASCII)
            Return Convert.ToBase64String(enc.GetBytes(text))
        End Function

    End Class

    Public Class InOut

        Public Shared Function ByteArrayToString(bytes As Byte(), enc As Encoding) As String
            Return enc.GetString(bytes)
        End Function

        Public Shared Sub WriteTextData(path As String, text As String, ByRef err As Exception)
            Try
                File.WriteAllText(path, text)
            Catch ex As Exception
                err = ex
            End Try
        End Sub

        Public Shared Function StreamToByteArray(stream As Stream, length As Integer) As Byte()
            Dim buffer(length - 1) As Byte
            Dim read As Integer = 0
            While read < length
                Dim n As Integer = stream.Read(buffer, read, length - read)
                If n <= 0 Then Exit While
                read += n
            End While
            Array.Resize(buffer, read)
            Return buffer
        End Function

    End Class

    Public Class Data

        ''' <summary>
        ''' Fills T's properties from "key=value" pairs; names are case-insensitive, unknown keys and
        ''' empty values are skipped.
        ''' </summary>
        Public Shared Function QueryStringToObject(Of T As New)(text As String, separator As String) As T
            Dim obj As New T
            If String.IsNullOrEmpty(text) Then Return obj
            If text.StartsWith("?") Then text = text.Substring(1)
            For Each pair In text.Split(New String() {separator}, StringSplitOptions.RemoveEmptyEntries)
                Dim pos As Integer = pair.IndexOf("="c)
                If pos <= 0 Then Continue For
                Dim value As String = HttpUtility.UrlDecode(pair.Substring(pos + 1))
                Dim prop As PropertyInfo = GetType(T).GetProperty(HttpUtility.UrlDecode(pair.Substring(0, pos)).Trim(), BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase)
                If prop Is Nothing OrElse Not prop.CanWrite OrElse String.IsNullOrEmpty(value) Then Continue For
                Try
                    prop.SetValue(obj, ConvertValue(value, prop.PropertyType))
                Catch ex As Exception
                End Try
            Next
            Return obj
        End Function

        Private Shared Function ConvertValue(value As String, type As Type) As Object
            If type Is GetType(String) OrElse type Is GetType(Object) Then Return value
            If type Is GetType(Boolean) Then Return value = "1" OrElse String.Equals(value, "true", StringComparison.OrdinalIgnoreCase)
            If type.IsEnum Then
                Dim number As Long
                If Long.TryParse(value, number) Then Return [Enum].ToObject(type, number)
                Return [Enum].Parse(type, value, True)
            End If
            Return Convert.ChangeType(value, type, Globalization.CultureInfo.InvariantCulture)
        End Function

        Public Shared Function GenericToXML(Of T)(obj As T, rootName As String) As XmlDocument
            Dim names As New XmlSerializerNamespaces()
            names.Add("", "")
            Using ms As New MemoryStream
                Using writer As XmlWriter = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
                    Dim serializer As New XmlSerializer(GetType(T), New XmlRootAttribute(rootName))
                    serializer.Serialize(writer, obj, names)
                End Using
                ms.Position = 0
                Dim doc As New XmlDocument
                doc.Load(ms)
                Return doc
            End Using
        End Function

        ''' <summary>
        ''' XML of the object, AES encrypted under the key when asked; the random IV leads the bytes.
        ''' </summary>
        Public Shared Function SerializeObject(obj As Object, encrypt As Boolean, key As String) As Byte()
            Using ms As New MemoryStream
                Dim serializer As New XmlSerializer(obj.GetType())
                serializer.Serialize(ms, obj)
                If Not encrypt Then Return ms.ToArray()
                Using aes As Aes = CreateAes(key)
                    aes.GenerateIV()
                    Dim plain As Byte() = ms.ToArray()
                    Dim cipher As Byte() = aes.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length)
                    Return aes.IV.Concat(cipher).ToArray()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' The object back from SerializeObject's bytes; Nothing when they cannot be read under the key.
        ''' </summary>
        Public Shared Function DeserializeObject(Of T)(bytes As Byte(), encrypt As Boolean, key As String) As T
            Try
                If encrypt Then
                    Using aes As Aes = CreateAes(key)
                        aes.IV = bytes.Take(16).ToArray()
                        bytes = aes.CreateDecryptor().TransformFinalBlock(bytes, 16, bytes.Length - 16)
                    End Using
                End If
                Using ms As New MemoryStream(bytes)
                    Return CType(New XmlSerializer(GetType(T)).Deserialize(ms), T)
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        End Function

        Private Shared Function CreateAes(key As String) As Aes
            Dim aes As Aes = Aes.Create()
            Using sha As SHA256 = SHA256.Create()
                aes.Key = sha.ComputeHash(Encoding.UTF8.GetBytes(If(key, "")))
            End Using
            Return aes
        End Function

    End Class

    Public Class XML

        Public Class XmlBuilder

            Public Class XmlNodeAttribute
                Public Property Name As String
                Public Property Value As String

                Public Sub New(name As String, value As String)
                    Me.Name = name
                    Me.Value = value
                End Sub
            End Class

            Public Shared Function XmlInitXmlDoc(rootName As String) As XmlDocument
                Dim doc As New XmlDocument
                doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
                doc.AppendChild(doc.CreateElement(rootName))
                Return doc
            End Function

            Public Shared Function XmlAppendNode(doc As XmlDocument, parent As XmlNode, name As String, attributes As List(Of XmlNodeAttribute), text As String) As XmlNode
                Dim node As XmlElement = doc.CreateElement(name)
                For Each attr In attributes
                    node.SetAttribute(attr.Name, attr.Value)
                Next
                If Not String.IsNullOrEmpty(text) Then node.InnerText = text
                Return parent.AppendChild(node)
            End Function

        End Class

        Public Class Converts

            Public Shared Function IndentXML(doc As XmlDocument) As String
                Dim sb As New StringBuilder
                Using writer As XmlWriter = XmlWriter.Create(sb, New XmlWriterSettings With {.Indent = True})
                    doc.Save(writer)
                End Using
                Return sb.ToString()
            End Function

            Public Shared Function XmlDocToBytes(doc As XmlDocument) As Byte()
                Using ms As New MemoryStream
                    Using writer As XmlWriter = XmlWriter.Create(ms, New XmlWriterSettings With {.Encoding = New UTF8Encoding(False)})
                        doc.Save(writer)
                    End Using
                    Return ms.ToArray()
                End Using
            End Function

            Public Shared Function XmlDocToString(doc As XmlDocument) As String
                Return doc.OuterXml
            End Function

        End Class

    End Class

    Public Class HTTP

        Public Enum ResponseType
            AttachmentDownload
            Binary
        End Enum

        ''' <summary>
        ''' Writes the bytes as the whole answer of the current request.
        ''' </summary>
        Public Shared Sub ResponseBYTE(bytes As Byte(), fileName As String, type As ResponseType, enc As Encoding)
            Dim response As HttpResponse = HttpContext.Current.Response
            response.Clear()
            response.ClearHeaders()
            response.ContentType = "application/octet-stream"
            If enc IsNot Nothing Then response.ContentEncoding = enc
            Dim disposition As String = If(type = ResponseType.AttachmentDownload, "attachment", "inline")
            response.AddHeader("Content-Disposition", String.Format("{0}; filename={1}", disposition, fileName))
            response.BinaryWrite(bytes)
        End Sub

    End Class

End Namespace
