' Stand-in for the TpsParse library's TpsFile and record types (the members the Suunto .sdl import
' calls). It reads no TopSpeed data: the header carries no "tOpS" marker and the lists are empty, so
' the import reports "Header not found" and reads no dives.
Namespace Tps

    Public Class TpsFile
        Public Sub New(ByVal Stream As IO.Stream)
        End Sub

        Public Function GetHeader() As Header.TpsHeader
            Return New Header.TpsHeader
        End Function

        Public Function GetTableNames() As List(Of Record.TableNameRecord)
            Return New List(Of Record.TableNameRecord)
        End Function

        Public Function GetTableDefinitions() As List(Of Record.TableDefinitionRecord)
            Return New List(Of Record.TableDefinitionRecord)
        End Function

        Public Function GetDataRecords(ByVal Table As Record.TableDefinitionRecord) As List(Of Record.DataRecord)
            Return New List(Of Record.DataRecord)
        End Function
    End Class

    Namespace Header
        Public Class TpsHeader
            Public Property TopSpeed As String = ""
        End Class
    End Namespace

    Namespace Record
        Public Class TableNameRecord
            Public Property Name As String = ""
            Public Property TableNumber As Integer
        End Class

        Public Class TableDefinitionRecord
            Public Property TableNumber As Integer
            Public Property RecordLength As Integer
            Public Property Fields As New List(Of FieldDefinitionRecord)
        End Class

        Public Class FieldDefinitionRecord
            Public Property FieldName As String = ""
            Public Property Index As Integer
        End Class

        Public Class DataRecord
            Public Property Values As New List(Of Object)
        End Class
    End Namespace

End Namespace
