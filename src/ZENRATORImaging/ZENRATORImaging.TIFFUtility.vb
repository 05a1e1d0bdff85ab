' Splits a multi-page TIFF into one CCITT Group 4 single-page TIFF per frame, each named from a
' document number and a four-digit zero-padded page number. Both SplitMultiPageTiff overloads open
' the file, select each frame in turn and save a copy of it. One numbers pages from 1 and lets a
' caller-supplied handler change each frame before it is written. The other numbers from a given
' start page. ProcessMultipageFilesInAdvance reads one record, looks up how many pages the
' document already has, and builds source and destination folders from the configured paths and
' the acquire date. It then calls the start-page overload so that new pages follow the stored
' ones.
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic.FileIO
Imports System.Data.OleDb

Namespace ZENRATORImaging
Public Class TIFFUtility

    ''' <summary>
    ''' The handler gets the bitmap with the current frame already selected, plus the 1-based page
    ''' number; it runs before the frame is copied, so anything it sets on bm is carried into the
    ''' saved page.
    ''' </summary>
    Public Delegate Sub AnnotationHandler(ByRef image As Bitmap, ByVal docNumber As String, ByVal page As Integer)

    Public Sub SplitMultiPageTiff(ByVal multiPageFile As String, ByVal docNumber As String, ByVal destinationPath As String, ByVal annHandler As AnnotationHandler)
        Dim tiffFile As String
        Dim bm As Bitmap = Nothing
        Dim fs As FileStream = Nothing
        Dim intNumPages As Integer
        Dim ep As New EncoderParameters(1)
        Dim tiffInfo As ImageCodecInfo = Nothing
        ' File names are appended directly to destinationPath, so it must end with a separator.
        If destinationPath.EndsWith("\") = False Then destinationPath &= "\"
        Dim ici() As ImageCodecInfo
        ici = ImageCodecInfo.GetImageEncoders
        Dim i As Integer
        ' Takes the first encoder whose MIME type is image/tiff.
        For i = 0 To ici.Length - 1
            If ici(i).MimeType = "image/tiff" Then
                tiffInfo = ici(i)
                Exit For
            End If
        Next
        ep.Param(0) = New EncoderParameter(Encoder.Compression, EncoderValue.CompressionCCITT4)

        ' A missing source file or one that cannot be decoded produces no output; only the decode
        ' failure is logged.
        If File.Exists(multiPageFile) Then
            Try
                fs = File.OpenRead(multiPageFile)
                bm = DirectCast(Bitmap.FromStream(fs), Bitmap)
            Catch ex As Exception
                frmMain.WriteLogEntry(docNumber & "> could not open file " & multiPageFile & ". Unable to convert image.")
            End Try

            If bm IsNot Nothing Then
                ' The frame count bounds the loop, whose counter is 1-based, while
                ' SelectActiveFrame takes index i - 1.
                intNumPages = bm.GetFrameCount(FrameDimension.Page)
                Try
                    For i = 1 To intNumPages
                        ' For example, docNumber "D9" and i = 7 give "D9-0007.tif".
                        tiffFile = docNumber & "-" & i.ToString.PadLeft(4, "0"c) & ".tif"

                        bm.SelectActiveFrame(FrameDimension.Page, i - 1)
                        'here is where we will build the annotation map xmp packet
                        If Not annHandler Is Nothing Then annHandler.Invoke(bm, docNumber, i)

                        ' Saved from a copy of the selected frame: libgdiplus writes every frame of bm.
                        Using pageFile As New FileStream(destinationPath & tiffFile, FileMode.Create), page As New Bitmap(bm)
                            page.Save(pageFile, tiffInfo, ep)
                        End Using
                    Next
                Finally
                    ' The stream stays open until the bitmap is disposed.
                    bm.Dispose() : fs.Dispose()
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Same split, but page numbers start at startPage and the destination folder is created when
    ''' missing.
    ''' </summary>
    Public Sub SplitMultiPageTiff(ByVal multiPageFile As String, ByVal docNumber As String, ByVal startPage As Integer, ByVal destinationPath As String)
        Dim tiffFile As String
        Dim bm As Bitmap = Nothing
        Dim fs As FileStream = Nothing
        Dim intNumPages As Integer
        Dim ep As New EncoderParameters(1)
        Dim tiffInfo As ImageCodecInfo = Nothing
        If destinationPath.EndsWith("\") = False Then destinationPath &= "\"
        Dim ici() As ImageCodecInfo
        ici = ImageCodecInfo.GetImageEncoders
        Dim i As Integer
        For i = 0 To ici.Length - 1
            If ici(i).MimeType = "image/tiff" Then
                tiffInfo = ici(i)
                Exit For
            End If
        Next
        ep.Param(0) = New EncoderParameter(Encoder.Compression, EncoderValue.CompressionCCITT4)

        If File.Exists(multiPageFile) Then
            Try
                fs = File.OpenRead(multiPageFile)
                bm = DirectCast(Bitmap.FromStream(fs), Bitmap)
            Catch ex As Exception
                frmMain.WriteLogEntry(docNumber & "> could not open file " & multiPageFile & ". Unable to convert image.")
            End Try

            If bm IsNot Nothing Then
                intNumPages = bm.GetFrameCount(FrameDimension.Page)
                Try
                    For i = 1 To intNumPages
                        ' With startPage 4, the first frame becomes "-0004.tif" and the third
                        ' becomes "-0006.tif".
                        tiffFile = docNumber & "-" & (startPage + i - 1).ToString.PadLeft(4, "0"c) & ".tif"

                        bm.SelectActiveFrame(FrameDimension.Page, i - 1)
                        If Not Directory.Exists(destinationPath) Then
                            Directory.CreateDirectory(destinationPath)
                        End If
                        Using pageFile As New FileStream(destinationPath & "\" & tiffFile, FileMode.Create), page As New Bitmap(bm)
                            page.Save(pageFile, tiffInfo, ep)
                        End Using
                    Next
                Finally
                    bm.Dispose() : fs.Dispose()
                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Works on the row dr is currently positioned on; count and ttl only feed the status message.
    ''' </summary>
    Public Sub ProcessMultipageFilesInAdvance(ByVal dr As OleDbDataReader, ByVal con As SqlConnection, ByVal imageFolder As String, ByVal imageDest As String, ByVal Dept As String, ByVal iDept As Integer, ByVal count As Integer, ByVal ttl As Integer)
        Dim DocId As Integer = 0
        Dim PageCount As Integer = 0
        Dim imgFileName As String
        Try
            'get information out of the recordset
            imgFileName = GlobalMethods.GetDataField(dr, "FileName")
            Dim IndexId As String = GlobalMethods.GetDataField(dr, "IndexID")
            Dim DocTypeId As String = GlobalMethods.GetDataField(dr, "DocTypeID")
            PageCount = Val(GlobalMethods.GetDataField(dr, "PageCount") & "")
            Dim src As String = GlobalMethods.GetDataField(dr, "ImageFolder")
            Dim AcquireDate As DateTime = dr("AcquireDate")
            ' Backslashes in the pattern are literal, so the result is nested year, month and day
            ' folder names without zero padding, ending in a backslash.
            Dim StrAcqDate As String = Format(AcquireDate, "yyyy\\M\\d") & "\"
            Dim docnum As String = IndexId
            ' Only an IndexId starting with "/" is changed, and then every slash becomes a hyphen,
            ' e.g. "/A/1" becomes "-A-1".
            If docnum.StartsWith("/") Then docnum = docnum.Replace("/", "-")

            DocId = GlobalMethods.GetDocID(con, docnum, iDept)
            ' Overrides the record's PageCount: with 3 pages already stored it becomes 4, so the
            ' split files start at 0004.
            PageCount = GlobalMethods.GetDocPages(con, DocId) + 1

            Dim sourcedir As String = String.Empty
            Dim destdir As String = String.Empty
            If String.IsNullOrEmpty(imageDest) Then
                If String.IsNullOrEmpty(imageFolder) Then
                    sourcedir = src
                    destdir = sourcedir
                Else
                    ' Keeps only the last segment of src, with its leading backslash, under
                    ' imageFolder; e.g. src "D:\scan\b1" with imageFolder "E:\img" gives
                    ' "E:\img\b1".
                    sourcedir = imageFolder & src.Substring(src.LastIndexOf("\"), src.Length - src.LastIndexOf("\"))
                    destdir = sourcedir
                End If
                sourcedir &= "\" & StrAcqDate
            Else
                destdir = imageDest
                sourcedir = imageFolder & src.Substring(src.LastIndexOf("\"), src.Length - src.LastIndexOf("\")) & "\" & StrAcqDate
            End If
            If String.IsNullOrEmpty(imageDest) Then
                If Directory.Exists(sourcedir & docnum) = False Then Directory.CreateDirectory(sourcedir & docnum)
            Else
                If Directory.Exists(imageDest & "\" & StrAcqDate & docnum) = False Then Directory.CreateDirectory(imageDest & "\" & DocTypeId & "\" & StrAcqDate & docnum)
            End If
            GlobalMethods.UpdateStatus("Processing multi-page images for document " & docnum, count, ttl, False)
            If String.IsNullOrEmpty(imageDest) Then
                ' With no imageDest the pages go into a folder named after the document inside the
                ' source date folder.
                If File.Exists(sourcedir & "\" & imgFileName) Then SplitMultiPageTiff(sourcedir & "\" & imgFileName, docnum, PageCount, sourcedir & docnum)
            ElseIf File.Exists(sourcedir & imgFileName) Then
                SplitMultiPageTiff(sourcedir & "\" & imgFileName, docnum, PageCount, imageDest & "\" & DocTypeId & "\" & StrAcqDate & docnum)
            End If
        Catch ex As Exception
            ' Any failure in this record is not rethrown; it only sets bSplitFailed.
            bSplitFailed = True
        End Try
    End Sub
End Class
End Namespace
