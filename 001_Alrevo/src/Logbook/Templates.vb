' Saves sets of logbook field values as XML template files under AppTemplatePath, reloads them,
' and writes them into one Logbook database row. LoadTemplate fills the header text and the shared
' Fields dictionary, SaveTemplate writes the dictionary back out, and ApplyTemplate copies each
' entry into the row column of the same name. Dictionary keys serve as both XML element names and
' Logbook column names.
Imports System.Xml

Namespace Alrevo.Logbook
Public Class Templates

#Region " Declarations "
    Private m_Description As String
    ''' <summary>
    ''' Each key must be a valid XML element name for saving and an existing Logbook column for
    ''' applying. A value of "%NULL%" stands for a database null.
    ''' </summary>
    Private m_Fields As Dictionary(Of String, String) = New Dictionary(Of String, String)
    Private m_TemplateInfo As String
#End Region

#Region " Properties "
    Public Property Description As String
        Get
            Return m_Description
        End Get
        Set(value As String)
            m_Description = value
        End Set
    End Property

    Public Property Fields As Dictionary(Of String, String)
        Get
            Return m_Fields
        End Get
        Set(value As Dictionary(Of String, String))
            m_Fields = value
        End Set
    End Property

    Public ReadOnly Property FieldCount As Integer
        Get
            Return m_Fields.Count
        End Get
    End Property

    Public ReadOnly Property TemplateInfo As String
        Get
            Return m_TemplateInfo
        End Get
    End Property

    Public ReadOnly Property TemplatePath As String
        Get
            Return AppTemplatePath
        End Get
    End Property
#End Region

#Region " Methods "
    Public Sub LoadTemplate(Filename As String)
        Dim Doc As XmlDocument = New XmlDocument
        Dim RootNode As XmlNode
        Dim FieldsNode As XmlNode
        Dim FieldList As XmlNodeList

        ' A name without a backslash is looked up in AppTemplatePath, joined by plain
        ' concatenation, and ".xml" is appended unless it is already there in any case. "Reef"
        ' becomes AppTemplatePath & "Reef.xml". A missing file returns early and leaves the
        ' earlier state unchanged.
        If Filename Is Nothing OrElse Filename = "" Then Exit Sub
        If Not Filename.Contains("\") Then Filename = AppTemplatePath & Filename
        If Not Filename.ToLower.EndsWith(".xml") Then Filename += ".xml"
        If Not IO.File.Exists(Filename) Then Exit Sub

        ' With no resolver, external DTDs or entities referenced by the file are not fetched while
        ' loading.
        Doc.XmlResolver = Nothing
        Doc.Load(Filename)
        RootNode = Doc.SelectSingleNode("/Template/Header")

        ' Every one of the six header children must exist; a missing one makes SelectSingleNode
        ' return Nothing, and reading InnerText then throws.
        If RootNode IsNot Nothing Then
            m_TemplateInfo = lngDLL.LoadText(13266) & " " & RootNode.SelectSingleNode("Logfile").InnerText & vbNewLine
            m_TemplateInfo &= lngDLL.LoadText(13267) & " " & RootNode.SelectSingleNode("Datecreated").InnerText & vbNewLine
            m_TemplateInfo &= lngDLL.LoadText(13268) & " " & RootNode.SelectSingleNode("Program").InnerText & vbNewLine
            m_TemplateInfo &= lngDLL.LoadText(13269) & " " & RootNode.SelectSingleNode("Appversion").InnerText & vbNewLine
            m_TemplateInfo &= lngDLL.LoadText(13270) & " " & RootNode.SelectSingleNode("Dbversion").InnerText & vbNewLine
            m_Description = RootNode.SelectSingleNode("Description").InnerText
        Else
            m_TemplateInfo = "Invalid Template file"
            m_Description = "Invalid Template file"
        End If

        ' Fields are cleared first so entries from a previous template never carry over. If there
        ' is no Fields section, the dictionary stays empty.
        m_Fields.Clear()
        RootNode = Doc.SelectSingleNode("/Template/Fields")
        If RootNode IsNot Nothing Then
            FieldList = RootNode.ChildNodes
            m_TemplateInfo &= lngDLL.LoadText(13271) & " " & FieldList.Count.ToString

            For Each FieldsNode In FieldList
                ' Dictionary.Add throws on a repeated element name, so each field may appear only
                ' once.
                m_Fields.Add(FieldsNode.Name, FieldsNode.InnerText)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Writes the XML declaration and a comment before the root element, then a header and one
    ''' element per field. The Datecreated text uses the current culture, and LoadTemplate only
    ''' displays it as text.
    ''' </summary>
    Public Sub SaveTemplate(Filename As String)
        Dim Doc As XmlDocument = New XmlDocument
        Dim Xmlnewelement As XmlElement = Doc.CreateElement("Template")
        Dim HeaderNelement As XmlElement
        Dim FieldsNelement As XmlElement
        Dim Xmlnewnodedeclarat As XmlDeclaration
        Dim Newcomment As XmlComment
        Dim NewNode As XmlElement

        Doc.AppendChild(Xmlnewelement)
        Xmlnewnodedeclarat = Doc.CreateXmlDeclaration("1.0", "UTF-8", Nothing)
        Doc.InsertBefore(Xmlnewnodedeclarat, Xmlnewelement)

        Newcomment = Doc.CreateComment(ProgramTitle & " Logbook Template File")
        Doc.InsertBefore(Newcomment, Xmlnewelement)

        HeaderNelement = Doc.CreateElement("Header")
        Xmlnewelement.AppendChild(HeaderNelement)

        NewNode = Doc.CreateElement("Type")
        NewNode.InnerText = "Logbook"
        HeaderNelement.AppendChild(NewNode)

        NewNode = Doc.CreateElement("Program")
        NewNode.InnerText = ProgramTitle
        HeaderNelement.AppendChild(NewNode)

        NewNode = Doc.CreateElement("Appversion")
        NewNode.InnerText = My.Application.Info.Version.ToString(4)
        HeaderNelement.AppendChild(NewNode)

        NewNode = Doc.CreateElement("Dbversion")
        NewNode.InnerText = Info.DBVersion.ToString
        HeaderNelement.AppendChild(NewNode)

        NewNode = Doc.CreateElement("Url")
        NewNode.InnerText = Tools.Web.GetAlreVoURL
        HeaderNelement.AppendChild(NewNode)

        NewNode = Doc.CreateElement("Datecreated")
        NewNode.InnerText = Now.ToString
        HeaderNelement.AppendChild(NewNode)

        NewNode = Doc.CreateElement("Logfile")
        NewNode.InnerText = Tools.File.FileOnly(LogFile)
        HeaderNelement.AppendChild(NewNode)

        NewNode = Doc.CreateElement("Description")
        NewNode.InnerText = m_Description
        HeaderNelement.AppendChild(NewNode)

        FieldsNelement = Doc.CreateElement("Fields")
        Xmlnewelement.AppendChild(FieldsNelement)

        ' CreateElement throws if a key is not a valid XML name.
        For Each FieldItem As KeyValuePair(Of String, String) In m_Fields
            NewNode = Doc.CreateElement(FieldItem.Key)
            NewNode.InnerText = FieldItem.Value
            FieldsNelement.AppendChild(NewNode)
        Next

        ' Uses the same path rule as LoadTemplate; Doc.Save overwrites an existing file of that
        ' name.
        If Not Filename.Contains("\") Then Filename = AppTemplatePath & Filename
        If Not Filename.ToLower.EndsWith(".xml") Then Filename += ".xml"
        Doc.Save(Filename)
    End Sub

    Public Sub ClearFields()
        m_Fields.Clear()
    End Sub

    ''' <summary>
    ''' Loads the row with the given ID and silently does nothing unless exactly one row comes back.
    ''' Each field value, or DBNull for "%NULL%", is then written into the column named by its key.
    ''' </summary>
    Public Sub ApplyTemplate(DiveID As Integer)
        Dim S As String = String.Format("SELECT * FROM Logbook WHERE ID={0}", DiveID)
        Dim DR As DataRow

        LogDB.LoadData(S, "Logbook")
        If LogDB.DBTable.Rows.Count <> 1 Then Exit Sub

        DR = LogDB.DBTable.Rows(0)

        For Each Field As KeyValuePair(Of String, String) In m_Fields
            If Field.Value = "%NULL%" Then
                DR(Field.Key) = DBNull.Value
            Else
                DR(Field.Key) = Field.Value
            End If
        Next

        ' The Updated column is stamped in UTC before UpdateData writes the changed table back.
        DR("Updated") = DateTime.UtcNow
        LogDB.UpdateData(LogDB.DBTable)
    End Sub

    Public Sub ApplyTemplate(DiveID As Integer, Filename As String)
        ' If the file does not exist, LoadTemplate returns early, so the fields already held are
        ' the ones applied.
        LoadTemplate(Filename)
        ApplyTemplate(DiveID)
    End Sub

    Public Function GetTemplates() As List(Of String)
        If IO.Directory.Exists(AppTemplatePath) Then
            ' Returns full paths; a missing template folder gives an empty list, not an error.
            Return New List(Of String)(IO.Directory.GetFiles(AppTemplatePath, "*.xml"))
        Else
            Return New List(Of String)
        End If
    End Function

    Public Function GetTemplateNames(WithoutExtension As Boolean) As List(Of String)
        If IO.Directory.Exists(AppTemplatePath) Then
            Dim TemplateList As List(Of String) = New List(Of String)(IO.Directory.GetFiles(AppTemplatePath, "*.xml"))
            For n As Integer = 0 To TemplateList.Count - 1
                ' Replaces each path with its file name, dropping the extension when requested.
                TemplateList(n) = Tools.File.FileOnly(TemplateList(n), WithoutExtension)
            Next
            Return TemplateList
        Else
            Return New List(Of String)
        End If

    End Function
#End Region
End Class
End Namespace
