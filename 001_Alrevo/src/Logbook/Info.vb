' Reports facts about the open logbook. Its properties are shared and read-only. Path parts, file
' size and write time come from the file system through LogFile. Dive numbers, schema version,
' last backup and owner name come from queries through LogDB. Nothing is cached, so every read
' repeats its file check or query. LogFile and LogDB must be set before any property is read.
Imports Alrevo.Common
Imports Alrevo.Converter
Imports Alrevo.Converter.Format
Imports Alrevo.Tools


Namespace Alrevo.Logbook
    Public Class Info

        Public Shared ReadOnly Property LogFileOnly As String
            Get
                Return IO.Path.GetFileName(LogFile)
            End Get
        End Property

        Public Shared ReadOnly Property LogPathOnly As String
            Get
                Return IO.Path.GetDirectoryName(LogFile)
            End Get
        End Property

        Public Shared ReadOnly Property LogFullPath As String
            Get
                Return LogFile
            End Get
        End Property

        Public Shared ReadOnly Property DiveCount As Integer
            Get
                ' Counts rows by ID. The result says how many dives are stored, not how high the
                ' dive numbers go.
                Return LogDB.SQLScalar("SELECT Count(ID) AS DiveCount FROM Logbook", -1)
            End Get
        End Property

        Public Shared ReadOnly Property FirstDive As Integer
            Get
                ' Uses the Number column, not ID. With Numbers 5, 6 and 9, FirstDive is 5 even if
                ' the rows were inserted in another order.
                Return ToNumericInt(LogDB.SQLScalar("SELECT Min(Number) AS DiveNumber FROM Logbook", -1))
            End Get
        End Property

        Public Shared ReadOnly Property LastDive As Integer
            Get
                Return ToNumericInt(LogDB.SQLScalar("SELECT Max(Number) AS DiveNumber FROM Logbook", -1))
            End Get
        End Property

        Public Shared ReadOnly Property DBVersion As Version
            Get
                ' The Version constructor throws when the stored text is not in major.minor form.
                ' Callers then get an exception, not a default.
                Return New Version(LogDB.SQLScalar("SELECT First(DBVersion) AS Ver FROM DBInfo", -1))
            End Get
        End Property

        Public Shared ReadOnly Property FileSize As Long
            Get
                Return File.GetFileSize(LogFile)
            End Get
        End Property

        Public Shared ReadOnly Property FileSizeString As String
            Get
                ' Reads the file size again instead of using FileSize, so the value is current at
                ' the moment of formatting.
                Return File.FormatFileSize(File.GetFileSize(LogFile))
            End Get
        End Property

        Public Shared ReadOnly Property LastModified As Date
            Get
                Return IO.File.GetLastWriteTime(LogFile)
            End Get
        End Property

        Public Shared ReadOnly Property LastBackup As Date
            Get
                ' Reads the same column as LastBackupString. This one converts it to a Date, the
                ' other to display text.
                Return ToNothingOrDate(LogDB.SQLScalar("SELECT First(LastBackup) AS Backup FROM DBInfo", -1))
            End Get
        End Property

        Public Shared ReadOnly Property LastBackupString As String
            Get
                Return ToDateTimeString(LogDB.SQLScalar("SELECT First(LastBackup) AS Backup FROM DBInfo", -1))
            End Get
        End Property

        Public Shared ReadOnly Property LogbookUser As String
            Get
                ' LoadData fills the shared LogDB.DBTable, and the next lines read that table. It
                ' must run first, and any other LoadData call in between would replace the rows.
                LogDB.LoadData("SELECT FirstName, LastName FROM Personal", "Personal")
                ' Only the first row of Personal is used. With no rows the result is an empty
                ' string.
                If LogDB.DBTable.Rows.Count > 0 Then
                    ' Build the name string and return
                    Dim Ret As String = ToNormalString(LogDB.DBTable.Rows.Item(0)("FirstName"))
                    ' The space is added only when a first name exists. First name A and last name
                    ' B give "A B", an empty first name with B gives "B", and A with an empty last
                    ' name gives "A ".
                    If Ret <> "" Then
                        Ret = Ret & " "
                    End If
                    Ret = Ret & ToNormalString(LogDB.DBTable.Rows.Item(0)("LastName"))

                    Return Ret
                Else
                    Return ""
                End If
            End Get
        End Property

    End Class
End Namespace
