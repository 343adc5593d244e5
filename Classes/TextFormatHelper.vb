' The maker's helper library (Transportes.Global.Common) is missing: this holds what the DAL calls.
Imports System.Xml
Imports System.Xml.Serialization

Namespace Global.Transportes.Global.Common.TextFormat

    Public NotInheritable Class TextFormatHelper

        ''' <summary>
        ''' The object as XmlSerializer writes it, without the XML declaration and namespaces, as the
        ''' procedures read it.
        ''' </summary>
        Public Shared Function SerializeObject(Of T)(ByVal Objeto As T) As String
            Dim Namespaces As New XmlSerializerNamespaces()
            Namespaces.Add("", "")
            Using Texto As New IO.StringWriter()
                Using Escritor = XmlWriter.Create(Texto, New XmlWriterSettings With {.OmitXmlDeclaration = True})
                    Call New XmlSerializer(GetType(T)).Serialize(Escritor, Objeto, Namespaces)
                End Using
                Return Texto.ToString()
            End Using
        End Function
    End Class

End Namespace
