' Models one piece of logbook equipment and provides shared helpers that check its next revision
' and O2 service dates against a warning window of EquipmentNotification days. Instances are
' compared by item name for sorting and treated as equal when their IDs match. The shared methods
' read the Equipment table through LogDB. Each call to LogDB.LoadData replaces LogDB.DBTable, so
' every method reads its rows straight after its own load. ShowRevisionWarning rebuilds all
' scheduled toasts, then shows one immediate toast, and uses GetRevisionDateString to format the
' dates.
Imports System.Windows.Media.Imaging
Imports Windows.UI.Notifications
Imports Microsoft.Toolkit.Uwp.Notifications

Namespace Alrevo.Logbook
    Public Class Equipment
        Implements IComparable
        Implements IEquatable(Of Equipment)

        ''' <summary>
        ''' Starts at -1 until a database ID is assigned. Equality uses only this value, so two
        ''' unsaved instances compare as equal.
        ''' </summary>
        Private m_ID As Integer = -1              ' DB-ID auto
        Private m_Item As String                   '  "Object"
        Private m_Manufacturer As String
        Private m_Serial As String                 'Serial
        ''' <summary>
        ''' The nullable dates use Nothing for a missing date. The shared helpers below instead take
        ''' plain Date values, where Date.MinValue (written as Nothing) plays that role.
        ''' </summary>
        Private m_DatePurchase As Date?          'DOP
        Private m_DateRevisionLast As Date?
        Private m_DateRevisionNext As Date?         'DateRN
        Private m_DateRevisionO2 As Date? 'O2ServiceDate
        Private m_Warranty As String               'Warranty
        Private m_Shop As String                   'Shop
        Private m_Price As Single?                  'Price
        Private m_PhotoPath As String                'Photos stored as external file
        Private m_Comments As String
        Private m_Weight As Double?              'Weight
        Private m_Inactive As Boolean

        Public Property ID As Integer
            Get
                Return m_ID
            End Get
            Set(ByVal value As Integer)
                m_ID = value
            End Set
        End Property
        Public Property Item As String
            Get
                Return m_Item
            End Get
            Set(ByVal value As String)
                m_Item = value
            End Set
        End Property
        Public Property Manufacturer As String
            Get
                Return m_Manufacturer
            End Get
            Set(ByVal value As String)
                m_Manufacturer = value
            End Set
        End Property
        Public Property Serial As String
            Get
                Return m_Serial
            End Get
            Set(ByVal value As String)
                m_Serial = value
            End Set
        End Property
        Public Property DatePurchase As Date?
            Get
                Return m_DatePurchase
            End Get
            Set(value As Date?)
                m_DatePurchase = value
            End Set
        End Property
        Public Property DateRevisionLast As Date?
            Get
                Return m_DateRevisionLast
            End Get
            Set(value As Date?)
                m_DateRevisionLast = value
            End Set
        End Property
        Public Property DateRevisionNext As Date?
            Get
                Return m_DateRevisionNext
            End Get
            Set(value As Date?)
                m_DateRevisionNext = value
            End Set
        End Property
        Public Property DateRevisionO2 As Date?
            Get
                Return m_DateRevisionO2
            End Get
            Set(value As Date?)
                m_DateRevisionO2 = value
            End Set
        End Property
        Public Property Warranty As String
            Get
                Return m_Warranty
            End Get
            Set(ByVal value As String)
                m_Warranty = value
            End Set
        End Property
        Public Property Shop As String
            Get
                Return m_Shop
            End Get
            Set(ByVal value As String)
                m_Shop = value
            End Set
        End Property
        Public Property Price As Single?
            Get
                Return m_Price
            End Get
            Set(ByVal value As Single?)
                m_Price = value
            End Set
        End Property
        Public Property PhotoPath As String
            Get
                Return m_PhotoPath
            End Get
            Set(ByVal value As String)
                m_PhotoPath = value
            End Set
        End Property
        Public Property Comments As String
            Get
                Return m_Comments
            End Get
            Set(ByVal value As String)
                m_Comments = value
            End Set
        End Property
        Public Property Weight As Double?
            Get
                Return m_Weight
            End Get
            Set(ByVal value As Double?)
                m_Weight = value
            End Set
        End Property
        Public Property Inactive As Boolean
            Get
                Return m_Inactive
            End Get
            Set(ByVal value As Boolean)
                m_Inactive = value
            End Set
        End Property

        ' empty constructor (new Equipment)
        Public Sub New()
        End Sub
        ' new Equipment of normal read
        Public Sub New(ByVal pItem As String)
            m_Item = pItem
        End Sub
        ' existing Equipment of normal read
        Public Sub New(ByVal pID As Integer, ByVal pItem As String)
            m_ID = pID
            m_Item = pItem
        End Sub
        ' existing Equipment php read
        Public Sub New(ByVal pID As Integer, ByVal pItem As String, ByVal pManufacturer As String)
            m_ID = pID
            m_Item = pItem
            m_Manufacturer = pManufacturer
        End Sub

        ''' <summary>
        ''' Sorts by item text using String.CompareTo, which is culture-sensitive. A Nothing item on
        ''' this instance throws, and any argument that is not an Equipment raises
        ''' ArgumentException.
        ''' </summary>
        Public Function CompareTo(ByVal obj As Object) As Integer Implements IComparable.CompareTo
            If TypeOf obj Is Equipment Then
                Dim Object2 As Equipment = obj
                Return m_Item.CompareTo(Object2.m_Item)
            Else
                Throw New ArgumentException("Object is not a Equipment")
            End If
        End Function

        ''' <summary>
        ''' Equality rests only on the ID, so all other fields may differ. Passing Nothing throws,
        ''' because other.ID is read directly.
        ''' </summary>
        Public Overloads Function Equals(ByVal other As Equipment) As Boolean Implements IEquatable(Of Equipment).Equals
            If m_ID = other.ID Then
                Equals = True
            Else
                Equals = False
            End If
        End Function

        ''' <summary>
        ''' A Nothing argument falls through to Object.Equals, which is reference equality and gives
        ''' False. A non-Equipment argument reaches End Function and returns the default False.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As System.Object) As Boolean
            If obj Is Nothing Then
                Return MyBase.Equals(obj)
            End If
            If TypeOf obj Is Equipment Then Return Equals(CType(obj, Equipment))
        End Function

        Public Shared Operator =(ByVal Equipment1 As Equipment, ByVal Equipment2 As Equipment) As Boolean
            ' Two Nothing operands are equal and one Nothing operand is unequal. Only when both
            ' are set does the ID comparison run.
            If Equipment1 Is Nothing OrElse Equipment2 Is Nothing Then Return Equipment1 Is Equipment2
            Return Equipment1.Equals(Equipment2)
        End Operator

        Public Shared Operator <>(ByVal Equipment1 As Equipment, ByVal Equipment2 As Equipment) As Boolean
            If Equipment1 Is Nothing OrElse Equipment2 Is Nothing Then Return Equipment1 IsNot Equipment2
            Return Not Equipment1.Equals(Equipment2)
        End Operator

        Public Overrides Function ToString() As String
            Return m_Item
        End Function

        ''' <summary>
        ''' Delegates to the shared overload that takes an instance. It gives the earlier of the two
        ''' dates, the O2 date on a tie, or "" when neither is set.
        ''' </summary>
        Public Function ToRevisionDateString(ByVal IncludeLabel As Boolean) As String
            Return GetRevisionDateString(Me, IncludeLabel)
        End Function

        ''' <summary>
        ''' Turns a comma-separated list of IDs into a comma-separated list of item names, looked up
        ''' in the given dictionary. Example: "3,x,7" with only 3 present gives the item text of
        ''' entry 3. Entries that are not numeric or not in the dictionary are skipped, and an empty
        ''' input gives "".
        ''' </summary>
        Public Shared Function GetEquipmentString(ByVal EquipmentDict As Dictionary(Of Integer, Equipment), ByVal EquipmentIDs As String) As String
            Dim ArrEquipmentIDs() As String = EquipmentIDs.Split(","c)
            Dim strEquipmentIDs As String = ""
            For Each EquipmentID In ArrEquipmentIDs
                If IsNumeric(EquipmentID) AndAlso EquipmentDict.ContainsKey(CInt(EquipmentID)) Then
                    strEquipmentIDs &= EquipmentDict(CInt(EquipmentID)).ToString() & ","
                End If
            Next
            ' Each accepted entry appends a trailing comma, so only the last one has to be trimmed
            ' off.
            strEquipmentIDs = strEquipmentIDs.TrimEnd(","c)
            Return strEquipmentIDs
        End Function

        Public Shared Function GetRevisionWarning() As Boolean
            ' Warnings are disabled when the setting is 0 or negative. A closed database or
            ' disabled setting reaches End Function and returns False.
            If LogDB.IsOpen AndAlso EquipmentNotification > 0 Then
                ' DateDiff counts days from now to the due date, so past-due dates give negative
                ' values and always match. A row whose date column is Null does not satisfy its
                ' half of the OR, so it needs the other date to qualify.
                Dim strCommand As String = "SELECT * FROM Equipment WHERE Inactive=False AND (DateDiff('d',Now(),DateRN) <= " &
                                           EquipmentNotification & " OR DateDiff('d',Now(),O2ServiceDate) <= " & EquipmentNotification & ")"
                LogDB.LoadData(strCommand, "Equipment")
                If LogDB.DBTable.Rows.Count > 0 Then Return True
            End If
        End Function

        ''' <summary>
        ''' Uses the same query as GetRevisionWarning but returns the row count. It returns the
        ''' default 0 when the database is closed or the setting is not positive.
        ''' </summary>
        Public Shared Function GetRevisionCount() As Integer
            If LogDB.IsOpen AndAlso EquipmentNotification > 0 Then
                Dim strCommand As String = "SELECT * FROM Equipment WHERE Inactive=False AND (DateDiff('d',Now(),DateRN) <= " &
                                           EquipmentNotification & " OR DateDiff('d',Now(),O2ServiceDate) <= " & EquipmentNotification & ")"
                LogDB.LoadData(strCommand, "Equipment")
                Return LogDB.DBTable.Rows.Count
            End If
        End Function

        ''' <summary>
        ''' Finds the earliest revision or O2 date still beyond the cutoff. With IncludeWarningTime
        ''' the cutoff is moved forward by the warning days and the result is moved back by the same
        ''' amount, which gives the day the warning window opens. Date.MinValue comes back when
        ''' nothing qualifies.
        ''' </summary>
        Public Shared Function GetNextRevision(ByVal IncludeWarningTime As Boolean) As Date
            Dim DateRevisionNext As Date
            Dim DateRevisionO2 As Date
            Dim DateNextRevision As Date = Date.Now
            ' Example with 14 warning days: the cutoff becomes now+14. A due date of now+10 is
            ' then skipped because its window is already open, while now+20 qualifies.
            If IncludeWarningTime Then DateNextRevision = DateNextRevision.AddDays(EquipmentNotification)

            Dim NextRevision As Date
            If LogDB.IsOpen AndAlso EquipmentNotification > 0 Then
                LogDB.LoadData("SELECT DateRN, O2ServiceDate FROM Equipment WHERE Inactive=0", "Equipment")
                For Each dr As DataRow In LogDB.DBTable.Rows
                    ' Empty cells become Date.MinValue here, and MinValue can never pass the
                    ' cutoff test below.
                    DateRevisionNext = Converter.Format.ToDateOrEmptyDate(dr("DateRN"))
                    DateRevisionO2 = Converter.Format.ToDateOrEmptyDate(dr("O2ServiceDate"))

                    ' Nothing as a Date is Date.MinValue, which means no pick yet. A row
                    ' replaces it only with a date after the cutoff and earlier than the current
                    ' pick.
                    If DateRevisionNext > DateNextRevision AndAlso (DateRevisionNext < NextRevision OrElse NextRevision = Nothing) Then
                        NextRevision = DateRevisionNext
                    End If
                    If DateRevisionO2 > DateNextRevision AndAlso (DateRevisionO2 < NextRevision OrElse NextRevision = Nothing) Then
                        NextRevision = DateRevisionO2
                    End If
                Next
                ' Continuing the example, a pick of now+20 becomes now+6. The MinValue check
                ' avoids subtracting days from the smallest Date, which would overflow.
                If IncludeWarningTime Then
                    If NextRevision > Nothing Then NextRevision = NextRevision.AddDays(-EquipmentNotification)
                End If
            End If
            Return NextRevision
        End Function

        ''' <summary>
        ''' Clears every scheduled toast and rebuilds one scheduled toast per item whose window
        ''' opens in the future. Items already inside their window are counted for one immediate
        ''' toast. With one such item the toast names it and uses its photo; with several it shows a
        ''' count summary.
        ''' </summary>
        Public Shared Sub ShowRevisionWarning()
            Dim EquipmentID As Integer
            Dim DateRevisionNext As Date
            Dim DateRevisionO2 As Date
            Dim NotificationDate As Date
            Dim CurrentDate As Date = Date.Now
            Dim Count As Integer = 0
            Dim Title As String = ""
            Dim Content As String = ""
            Dim FilePathOrName As String
            Dim FilePath As String = ""
            Dim Photo As BitmapImage
            ' Photos stored as database blobs are written to this fixed file so the immediate
            ' toast can point to them by path.
            Dim ImagePathTemp As String = AppDataPath & "EquipmentNotification.png"

            Try
                Dim notifier As ToastNotifierCompat = ToastNotificationManagerCompat.CreateToastNotifier()

                ' Remove existing notification
                For Each scheduledToast As ScheduledToastNotification In notifier.GetScheduledToastNotifications
                    ' The schedule is rebuilt from scratch on each call, so items that were edited
                    ' or made inactive do not keep old toasts.
                    notifier.RemoveFromSchedule(scheduledToast)
                Next

                If LogDB.IsOpen AndAlso EquipmentNotification > 0 Then

                    ' Rows are ordered by name, so with exactly one match the title, content and
                    ' photo belong to that row.
                    LogDB.LoadData("SELECT * FROM Equipment WHERE Inactive=0 ORDER BY Object", "Equipment")
                    For Each dr As DataRow In LogDB.DBTable.Rows


                        DateRevisionNext = Converter.Format.ToDateOrEmptyDate(dr("DateRN"))
                        DateRevisionO2 = Converter.Format.ToDateOrEmptyDate(dr("O2ServiceDate"))
                        ' check all revisions
                        If (DateRevisionNext > Nothing AndAlso DateRevisionNext.Subtract(CurrentDate).TotalDays <= EquipmentNotification) OrElse
                            (DateRevisionO2 > Nothing AndAlso DateRevisionO2.Subtract(CurrentDate).TotalDays <= EquipmentNotification) Then

                            EquipmentID = CInt(dr("ID"))
                            Title = Converter.Format.ToNormalString(dr("Object"))
                            ' Passing the current setting as the threshold means the text is
                            ' produced only because this row is already inside the window.
                            Content = GetRevisionDateString(DateRevisionNext, DateRevisionO2, True, EquipmentNotification)

                            FilePathOrName = Converter.Format.ToNormalString(dr("PhotoPath"))
                            ' An external photo file is used when it exists; otherwise the blob is
                            ' exported to the temporary file.
                            If System.IO.File.Exists(FilePathOrName) Then
                                FilePath = FilePathOrName
                            Else
                                ' Check picture
                                Photo = Tools.Database.ImageFromBlob(dr("Photo"))
                                If Photo IsNot Nothing Then
                                    Tools.Graphic.SaveImageToFile(Photo, ImagePathTemp)
                                    FilePath = ImagePathTemp
                                End If
                            End If

                            Count += 1
                        End If

                        ' Schedules a future toast only when at least one date lies beyond the
                        ' window. A row can both count toward the immediate toast and get a
                        ' scheduled one, when one date is inside the window and the other is
                        ' beyond it.
                        If DateRevisionNext > CurrentDate.AddDays(EquipmentNotification) OrElse DateRevisionO2 > CurrentDate.AddDays(EquipmentNotification) Then
                            ' reduce date with warning
                            If DateRevisionNext > Nothing Then DateRevisionNext = DateRevisionNext.AddDays(-EquipmentNotification)
                            If DateRevisionO2 > Nothing Then DateRevisionO2 = DateRevisionO2.AddDays(-EquipmentNotification)
                            ' determine next notification date
                            If (DateRevisionO2 > Date.Now AndAlso DateRevisionO2 < DateRevisionNext) OrElse DateRevisionNext < Date.Now Then
                                NotificationDate = DateRevisionO2
                            Else
                                NotificationDate = DateRevisionNext
                            End If

                            ' A chosen date that is already past, such as an empty O2 date with a
                            ' past revision date, schedules nothing.
                            If NotificationDate > Date.Now Then
                                Dim notificationContent As New ToastContentBuilder()
                                notificationContent.AddArgument("Equipment", dr("ID"))
                                notificationContent.AddText(Converter.Format.ToNormalString(dr("Object")))
                                ' Integer.MaxValue makes the window test in GetRevisionDateString
                                ' pass for any set date, so the text is always filled in.
                                notificationContent.AddText(GetRevisionDateString(DateRevisionNext, DateRevisionO2, True, Integer.MaxValue))


                                notificationContent.AddButton(lngDLL.LoadText(7131), ToastActivationType.Foreground, "Settings=5")

                                ' Check picture
                                FilePathOrName = Converter.Format.ToNormalString(dr("PhotoPath"))
                                If Not System.IO.File.Exists(FilePathOrName) Then
                                    Photo = Tools.Database.ImageFromBlob(dr("Photo"))
                                    If Photo IsNot Nothing Then
                                        ' Each item writes its own image file named after its ID,
                                        ' because a scheduled toast reads the file later and must
                                        ' not share a path with other items.
                                        Tools.Graphic.SaveImageToFile(Photo, AppDataPath & "EquipmentNotification" & dr("ID") & ".png")
                                        FilePathOrName = AppDataPath & "EquipmentNotification" & dr("ID") & ".png"
                                    End If
                                End If
                                If System.IO.File.Exists(FilePathOrName) Then
                                    notificationContent.AddAppLogoOverride(New Uri("file:///" + FilePathOrName))
                                End If

                                Dim newToast As New ScheduledToastNotification(notificationContent.GetXml, NotificationDate)
                                ' The toast tag is the item ID, so each scheduled toast can be
                                ' told apart from the others.
                                newToast.Tag = CStr(dr("ID"))
                                notifier.AddToSchedule(newToast)
                            End If
                        End If
                    Next

                End If
                If Count > 0 Then
                    ' send notification
                    If Count > 1 Then
                        ' An ID of -1 together with generic text marks a summary toast that does
                        ' not refer to a single item.
                        EquipmentID = -1
                        Title = lngDLL.LoadText(2066) ' Name
                        Content = lngDLL.LoadText(7137, Count.ToString)
                        ' series message "%1 Equipment's has a revision date in the next %2 days."
                    End If
                    Dim notificationContent As New ToastContentBuilder()
                    notificationContent.AddArgument("Equipment", EquipmentID)
                    notificationContent.AddText(Title)
                    notificationContent.AddText(Content)

                    notificationContent.AddButton(lngDLL.LoadText(7131), ToastActivationType.Foreground, "Settings=5")


                    If System.IO.File.Exists(FilePath) Then
                        notificationContent.AddAppLogoOverride(New Uri("file:///" + FilePath))
                    End If

                    Dim newToast As New ToastNotification(notificationContent.GetXml)
                    ' A fixed tag lets the history check below recognise an earlier summary or
                    ' single-item toast from this method.
                    newToast.Tag = EquipmentNotificationTag
                    ' supress popup if item is still in notification center
                    For Each historytoast As ToastNotification In ToastNotificationManagerCompat.History.GetHistory
                        If historytoast.Tag = newToast.Tag Then
                            ' The toast is still shown, but without a popup, when one with the
                            ' same tag is already in the notification center.
                            newToast.SuppressPopup = True
                            Exit For
                        End If
                    Next
                    ' When the process was started by clicking a toast, the immediate toast is not
                    ' shown again. The schedule above has already been rebuilt by then.
                    If Not ToastNotificationManagerCompat.WasCurrentProcessToastActivated() Then
                        notifier.Show(newToast)
                    End If
                End If

            Catch ex As Exception
            End Try
        End Sub

        ''' <summary>
        ''' Unlike ShowRevisionWarning, this only removes scheduled toasts. Toasts already shown are
        ''' cleared only when ClearHistory is True.
        ''' </summary>
        Public Shared Sub ClearScheduledNotifications(ByVal ClearHistory As Boolean)
            Dim notifier As ToastNotifierCompat = ToastNotificationManagerCompat.CreateToastNotifier()

            ' Remove existing notification
            For Each scheduledToast As ScheduledToastNotification In notifier.GetScheduledToastNotifications
                notifier.RemoveFromSchedule(scheduledToast)
            Next

            If ClearHistory Then
                ToastNotificationManagerCompat.History.Clear()
            End If

        End Sub

        ''' <summary>
        ''' Formats the earlier of the two nullable dates, with the label that matches its kind.
        ''' Equal dates go to the O2 branch, because the strict less-than comparison fails.
        ''' </summary>
        Public Shared Function GetRevisionDateString(ByVal Item As Equipment, ByVal IncludeLabel As Boolean) As String
            If Item.DateRevisionNext IsNot Nothing AndAlso Item.DateRevisionO2 IsNot Nothing Then
                If Item.DateRevisionNext < Item.DateRevisionO2 Then
                    Return CStr(IIf(IncludeLabel, lngDLL.LoadText(4571) & " ", "") & Item.DateRevisionNext.Value.ToShortDateString)
                Else
                    Return CStr(IIf(IncludeLabel, lngDLL.LoadText(4580) & " ", "") & Item.DateRevisionO2.Value.ToShortDateString)
                End If
            ElseIf Item.DateRevisionNext IsNot Nothing Then
                Return CStr(IIf(IncludeLabel, lngDLL.LoadText(4571) & " ", "") & Item.DateRevisionNext.Value.ToShortDateString)
            ElseIf Item.DateRevisionO2 IsNot Nothing Then
                Return CStr(IIf(IncludeLabel, lngDLL.LoadText(4580) & " ", "") & Item.DateRevisionO2.Value.ToShortDateString)
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Works on MinValue-as-empty dates and returns text only when at least one set date is
        ''' within EquipmentNotification days from now, past dates included. The earliest set date
        ''' is then shown, and it is always within the window, because it is no later than the date
        ''' that passed the test.
        ''' </summary>
        Public Shared Function GetRevisionDateString(ByVal DateRevisionNext As Date, ByVal DateRevisionO2 As Date, ByVal IncludeLabel As Boolean, ByVal EquipmentNotification As Integer) As String
            If (DateRevisionNext > Nothing AndAlso DateRevisionNext.Subtract(Date.Now).TotalDays <= EquipmentNotification) OrElse
                            (DateRevisionO2 > Nothing AndAlso DateRevisionO2.Subtract(Date.Now).TotalDays <= EquipmentNotification) Then
                ' Both date tests are always evaluated here because And does not short-circuit.
                ' Neither test can fail at runtime, so the result is the same as AndAlso.
                If DateRevisionNext > Nothing And DateRevisionO2 > Nothing Then
                    If DateRevisionNext < DateRevisionO2 Then
                        Return CStr(IIf(IncludeLabel, lngDLL.LoadText(4571) & " ", "") & DateRevisionNext.ToShortDateString)
                    Else
                        Return CStr(IIf(IncludeLabel, lngDLL.LoadText(4580) & " ", "") & DateRevisionO2.ToShortDateString)
                    End If
                ElseIf DateRevisionNext > Nothing Then
                    Return CStr(IIf(IncludeLabel, lngDLL.LoadText(4571) & " ", "") & DateRevisionNext.ToShortDateString)
                ElseIf DateRevisionO2 > Nothing Then
                    Return CStr(IIf(IncludeLabel, lngDLL.LoadText(4580) & " ", "") & DateRevisionO2.ToShortDateString)
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        End Function

        ''' <summary>
        ''' Applies the same window test for one row's values and returns False when warnings are
        ''' disabled or the item is inactive. Example with 30 days: a revision date 10 days ago
        ''' gives -10, which is at most 30, so the result is True.
        ''' </summary>
        Public Shared Function IsRevision(ByVal DateRevisionNext As Date, ByVal DateRevisionO2 As Date, ByVal Inactive As Boolean, ByVal EquipmentNotification As Integer) As Boolean
            If EquipmentNotification > 0 AndAlso Inactive = False Then
                If (DateRevisionNext > Nothing AndAlso DateRevisionNext.Subtract(Date.Now).TotalDays <= EquipmentNotification) OrElse
                            (DateRevisionO2 > Nothing AndAlso DateRevisionO2.Subtract(Date.Now).TotalDays <= EquipmentNotification) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        End Function

    End Class

    Public Class EquipmentSet

    End Class
End Namespace
