' Offers content from a desktop window through the Windows share UI. The constructor binds a
' DataTransferManagerHelper to the window handle and subscribes to its DataRequested event. The
' caller sets the content properties and then calls ShowShareUI. When Windows asks for data,
' OnDataRequested copies every property that is not Nothing into the request's DataPackage, so
' properties set after construction still take effect.
Imports Windows.ApplicationModel.DataTransfer
Imports Windows.Storage
Imports System.IO
Imports Windows.Storage.Streams
Imports Alrevo.Tools

Namespace Tools
Public Class Share
    Private clsShare As DataTransferManagerHelper

    Public Property ApplicationName As String = ""
    Public Property Title As String
    Public Property Description As String = ""
    Public Property SharedText As String
    Public Property SharedRTF As String
    Public Property SharedLink As String
    Public Property SharedBitmapPath As String
    Public Property SharedBitmapUri As Uri
    Public Property SharedBitmapStream As Stream
    Public Property SharedFilePath As String

    Public Sub New(WindowHandle As IntPtr, ShareTitle As String)
        Title = ShareTitle
        clsShare = New DataTransferManagerHelper(WindowHandle)
        ' Subscribing here, once per instance, means each share request from this window is
        ' answered by this object's current property values.
        AddHandler clsShare.DataTransferManager.DataRequested, AddressOf OnDataRequested
    End Sub


    Public Shared Function IsSupported() As Boolean
        Return SystemTools.RunsOnWin8()
    End Function
    Public Sub ShowShareUI()
        clsShare.ShowShareUI()
    End Sub

    ''' <summary>
    ''' Async Sub because it is an event handler; the Awaits inside would otherwise return control
    ''' before the package is filled.
    ''' </summary>
    Private Async Sub OnDataRequested(sender As DataTransferManager, args As DataRequestedEventArgs)
        Dim requestData As DataPackage = args.Request.Data
        ' The deferral keeps the request open across the Awaits below. Complete runs after
        ' every set item has been added, or after a file could not be read.
        Dim requestDataDeferral As DataRequestDeferral = args.Request.GetDeferral()

        requestData.Properties.ApplicationName = ApplicationName
        requestData.Properties.Title = Title
        requestData.Properties.Description = Description

        If SharedText IsNot Nothing Then requestData.SetText(SharedText)
        If SharedRTF IsNot Nothing Then requestData.SetRtf(SharedRTF)
        If SharedLink IsNot Nothing Then requestData.SetWebLink(New Uri(SharedLink))

        Try
        ' File lookup is awaited; a missing or unreadable file throws and jumps to the Catch, so
        ' the items after it are not added.
        If SharedBitmapPath IsNot Nothing Then
            Dim F As StorageFile = Await StorageFile.GetFileFromPathAsync(SharedBitmapPath)
            requestData.SetBitmap(RandomAccessStreamReference.CreateFromFile(F))
        End If
        If SharedBitmapUri IsNot Nothing Then requestData.SetBitmap(RandomAccessStreamReference.CreateFromUri(SharedBitmapUri))
        If SharedBitmapStream IsNot Nothing Then requestData.SetBitmap(RandomAccessStreamReference.CreateFromStream(SharedBitmapStream.AsRandomAccessStream))

        If SharedFilePath IsNot Nothing Then
            Dim F As StorageFile = Await StorageFile.GetFileFromPathAsync(SharedFilePath)
            ' SetStorageItems takes a collection, so the single file is wrapped in a one-element
            ' list.
            Dim A As New List(Of IStorageItem)
            A.Add(F)
            requestData.SetStorageItems(A)
        End If
        Catch ex As Exception
            ' Marks the request as failed and shows the exception text to the user in place of the
            ' share targets.
            args.Request.FailWithDisplayText(ex.Message)
        Finally
            ' Runs on both success and failure, so the deferral is always released once the Try
            ' block is entered.
            requestDataDeferral.Complete()
        End Try
    End Sub
End Class
End Namespace
