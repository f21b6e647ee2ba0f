Namespace Global.HelpersObnorelPublic

    ''' <summary>
    ''' Small string helpers.
    ''' </summary>
    Public Class Common

        ''' <summary>
        ''' Returns length random hex characters (at most 32), e.g. for temp folder names.
        ''' </summary>
        Public Shared Function NewGUID(ByVal length As Integer) As String
            Return Guid.NewGuid().ToString("N").Substring(0, length)
        End Function

        ''' <summary>
        ''' Joins the items of list with separator, e.g. "!desktopicon, !quicklaunchicon".
        ''' </summary>
        Public Shared Function ArrayToString(ByVal list As ArrayList, ByVal separator As String) As String
            Return String.Join(separator, list.ToArray())
        End Function
    End Class

    ''' <summary>
    ''' File helpers. Those given err put the failure's message into it instead of throwing.
    ''' </summary>
    Public Class InOut

        Public Shared Sub CopyFile(ByRef err As String, ByVal fromPath As String, ByVal toPath As String)
            Try
                IO.File.Copy(fromPath, toPath, True)
            Catch ex As Exception
                err = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Returns the file's bytes, or Nothing when it cannot be read.
        ''' </summary>
        Public Shared Function FileToByteArray(ByRef err As String, ByVal path As String) As Byte()
            Try
                Return IO.File.ReadAllBytes(path)
            Catch ex As Exception
                err = ex.Message
                Return Nothing
            End Try
        End Function

        Public Shared Sub BytesToFile(ByRef err As String, ByVal bytes As Byte(), ByVal path As String)
            Try
                IO.File.WriteAllBytes(path, bytes)
            Catch ex As Exception
                err = ex.Message
            End Try
        End Sub

        ''' <summary>
        ''' Deletes the folder with all it holds; a missing folder is left as it is.
        ''' </summary>
        Public Shared Sub DeleteDirectory(ByVal path As String)
            If IO.Directory.Exists(path) Then IO.Directory.Delete(path, True)
        End Sub

        Public Shared Sub DeleteFile(ByVal path As String)
            IO.File.Delete(path)
        End Sub
    End Class
End Namespace

Namespace Global.HelpersObnorelPublic.Crypt

    Public Class MD5

        Public Enum MD5Format
            Hex
        End Enum

        ''' <summary>
        ''' Returns the MD5 digest of the UTF-8 text as 32 lowercase hex characters.
        ''' </summary>
        Public Shared Function MD5Hash(ByVal text As String, ByVal format As MD5Format) As String
            Using md5 = System.Security.Cryptography.MD5.Create()
                Return BitConverter.ToString(md5.ComputeHash(System.Text.Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLower()
            End Using
        End Function
    End Class
End Namespace

Namespace Global.HelpersObnorelPublic.XML

    ''' <summary>
    ''' Builds XML documents node by node. Each XmlAppendNode returns the node it appended.
    ''' </summary>
    Public Class XmlBuilder

        Public Class XmlNodeAttribute
            Public Property Name As String
            Public Property Value As String

            Public Sub New(ByVal name As String, ByVal value As String)
                Me.Name = name
                Me.Value = value
            End Sub
        End Class

        ''' <summary>
        ''' The XML declaration is ChildNodes(0) and the root element ChildNodes(1).
        ''' </summary>
        Public Shared Function XmlInitXmlDoc(ByVal rootName As String) As System.Xml.XmlDocument
            Dim doc As New System.Xml.XmlDocument()
            doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", Nothing))
            doc.AppendChild(doc.CreateElement(rootName))
            Return doc
        End Function

        Public Shared Function XmlAppendNode(ByVal doc As System.Xml.XmlDocument, ByVal parent As System.Xml.XmlNode, ByVal name As String, ByVal innerText As String) As System.Xml.XmlNode
            Return XmlAppendNode(doc, parent, name, New List(Of XmlNodeAttribute)(), innerText)
        End Function

        Public Shared Function XmlAppendNode(ByVal doc As System.Xml.XmlDocument, ByVal parent As System.Xml.XmlNode, ByVal name As String, ByVal attribute As XmlNodeAttribute, ByVal innerText As String) As System.Xml.XmlNode
            Return XmlAppendNode(doc, parent, name, New List(Of XmlNodeAttribute) From {attribute}, innerText)
        End Function

        Public Shared Function XmlAppendNode(ByVal doc As System.Xml.XmlDocument, ByVal parent As System.Xml.XmlNode, ByVal name As String, ByVal attributes As List(Of XmlNodeAttribute), ByVal innerText As String) As System.Xml.XmlNode
            Dim node As System.Xml.XmlElement = doc.CreateElement(name)
            For Each attribute In attributes
                node.SetAttribute(attribute.Name, attribute.Value)
            Next
            If innerText > "" Then node.InnerText = innerText
            Return parent.AppendChild(node)
        End Function
    End Class
End Namespace
