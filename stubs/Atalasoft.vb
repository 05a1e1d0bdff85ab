' Stand-in for the Atalasoft imaging and annotation libraries (Atalasoft.Imaging, .Imaging.Codec,
' .Annotate, .Annotate.UI): only what ZENRATOR.ImageRedactions calls.
' AnnotationController.Save gives an XMP packet (UTF-8) holding the layers' rectangles:
'   <?xpacket begin="(BOM)" id="W5M0MpCehiHzreSzNTczkc9d"?>
'   <x:xmpmeta xmlns:x="adobe:ns:meta/"><rdf:RDF xmlns:rdf="http://www.w3.org/1999/02/22-rdf-syntax-ns#">
'     <rdf:Description rdf:about=""><ann:layers rdf:parseType="Literal">
'       <ann:layer><ann:rectangle x="10" y="20" width="100" height="50" fill="#000000" /></ann:layer>
'     </ann:layers></rdf:Description></rdf:RDF></x:xmpmeta>
'   <?xpacket end="w"?>
' with xmlns:ann="urn:welvovio:annotations/" (pixels; fill is the RGB colour of the brush).
' TiffEncoder.Save writes a baseline little-endian TIFF itself (libgdiplus drops tag 700 when it
' saves): one strip, always uncompressed (the CCITT codings it may be asked for are not implemented),
' 1 bit WhiteIsZero when every pixel is black or white, else 24-bit RGB, the image's resolution, and
' the Xmp bytes in tag 700.
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices
Imports <xmlns:x="adobe:ns:meta/">
Imports <xmlns:rdf="http://www.w3.org/1999/02/22-rdf-syntax-ns#">
Imports <xmlns:ann="urn:welvovio:annotations/">

Namespace Global.Atalasoft.Imaging
    Public Class AtalaImage
        Implements IDisposable
        Friend ReadOnly Picture As Bitmap

        ''' <summary>Loads page `frame` of the file into memory (the file is not held open).</summary>
        Public Sub New(path As String, frame As Integer, progress As Object)
            Picture = Image.FromStream(New MemoryStream(File.ReadAllBytes(path)))
            If frame > 0 Then Picture.SelectActiveFrame(FrameDimension.Page, frame)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Picture.Dispose()
        End Sub
    End Class
End Namespace

Namespace Global.Atalasoft.Imaging.Codec
    ''' <summary>The TIFF Compression tag's values.</summary>
    Public Enum TiffCompression
        None = 1
        CcittRle = 2
        Group3 = 3
        Group4 = 4
    End Enum

    Public Class TiffEncoder
        Public Property Compression As TiffCompression
        Public Property Xmp As Byte()

        Public Sub New(compression As TiffCompression)
            Me.Compression = compression
        End Sub

        ''' <summary>Writes the image as a TIFF from the stream's position and cuts the stream off after it.</summary>
        Public Sub Save(stream As Stream, image As AtalaImage, progress As Object)
            Dim bmp As Bitmap = image.Picture
            Dim w As Integer = bmp.Width, h As Integer = bmp.Height
            Dim px(w * h - 1) As Integer
            Dim lk As BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
            For y As Integer = 0 To h - 1
                Marshal.Copy(IntPtr.Add(lk.Scan0, y * lk.Stride), px, y * w, w)
            Next
            bmp.UnlockBits(lk)
            Dim bilevel As Boolean = px.All(Function(p) (p And &HFFFFFF) = 0 OrElse (p And &HFFFFFF) = &HFFFFFF)
            Dim rowLen As Integer = If(bilevel, (w + 7) \ 8, w * 3)
            Dim data(rowLen * h - 1) As Byte
            For y As Integer = 0 To h - 1
                For x As Integer = 0 To w - 1
                    Dim p As Integer = px(y * w + x)
                    If Not bilevel Then
                        data(y * rowLen + x * 3) = CByte((p >> 16) And &HFF)
                        data(y * rowLen + x * 3 + 1) = CByte((p >> 8) And &HFF)
                        data(y * rowLen + x * 3 + 2) = CByte(p And &HFF)
                    ElseIf (p And &HFFFFFF) = 0 Then
                        data(y * rowLen + x \ 8) = data(y * rowLen + x \ 8) Or CByte(&H80 >> (x Mod 8))
                    End If
                Next
            Next

            ' Layout: header, the directory, BitsPerSample (8,8,8), the two resolutions, Xmp, the strip.
            Dim xmpLen As Integer = If(Xmp Is Nothing, 0, Xmp.Length)
            Dim count As Integer = If(xmpLen > 0, 13, 12)
            Dim bpsAt As Integer = 8 + 2 + count * 12 + 4
            Dim resAt As Integer = bpsAt + 6
            Dim xmpAt As Integer = resAt + 16
            Dim dataAt As Integer = xmpAt + xmpLen + xmpLen Mod 2
            Dim ms As New MemoryStream
            Dim bw As New BinaryWriter(ms)
            ' type 1 BYTE, 3 SHORT, 4 LONG, 5 RATIONAL; one SHORT sits left-justified in the value field
            Dim entry = Sub(tag As Integer, type As Integer, n As Integer, value As Integer)
                            bw.Write(CUShort(tag)) : bw.Write(CUShort(type)) : bw.Write(n)
                            If type = 3 AndAlso n = 1 Then bw.Write(CUShort(value)) : bw.Write(CUShort(0)) Else bw.Write(value)
                        End Sub
            bw.Write(&H2A4949) : bw.Write(8)
            bw.Write(CUShort(count))
            entry(256, 4, 1, w)
            entry(257, 4, 1, h)
            If bilevel Then entry(258, 3, 1, 1) Else entry(258, 3, 3, bpsAt)
            entry(259, 3, 1, 1)
            entry(262, 3, 1, If(bilevel, 0, 2))
            entry(273, 4, 1, dataAt)
            entry(277, 3, 1, If(bilevel, 1, 3))
            entry(278, 4, 1, h)
            entry(279, 4, 1, data.Length)
            entry(282, 5, 1, resAt)
            entry(283, 5, 1, resAt + 8)
            entry(296, 3, 1, 2)
            If xmpLen > 0 Then entry(700, 1, xmpLen, xmpAt)
            bw.Write(0)
            bw.Write(CUShort(8)) : bw.Write(CUShort(8)) : bw.Write(CUShort(8))
            ' A bitmap without a resolution (0) gets GDI+'s default, 96 dpi.
            bw.Write(CInt(Math.Round(If(bmp.HorizontalResolution < 1, 96, bmp.HorizontalResolution)))) : bw.Write(1)
            bw.Write(CInt(Math.Round(If(bmp.VerticalResolution < 1, 96, bmp.VerticalResolution)))) : bw.Write(1)
            If xmpLen > 0 Then bw.Write(Xmp)
            If xmpLen Mod 2 = 1 Then bw.Write(CByte(0))
            bw.Write(data)
            bw.Flush()
            ms.WriteTo(stream)
            stream.SetLength(stream.Position)
        End Sub
    End Class
End Namespace

Namespace Global.Atalasoft.Annotate
    Public Class AnnotationBrush
        Public Property Color As Color
        Public Sub New(color As Color)
            Me.Color = color
        End Sub
    End Class

    Public Class AnnotationPen
        Public Property Color As Color
        Public Property Width As Single
        Public Sub New(color As Color, width As Single)
            Me.Color = color
            Me.Width = width
        End Sub
    End Class

    Public Class LayerAnnotation
        Public ReadOnly Property Items As New List(Of RectangleAnnotation)
    End Class

    Public Class RectangleAnnotation
        Public Property Location As PointF
        Public Property Size As SizeF
        Public Property Fill As AnnotationBrush
        Public Property Outline As AnnotationPen
        Public Property Translucent As Boolean

        Public Sub New(fill As AnnotationBrush, outline As AnnotationPen)
            Me.Fill = fill
            Me.Outline = outline
        End Sub

        Public Sub New(bounds As RectangleF, fill As AnnotationBrush, outline As AnnotationPen)
            Me.New(fill, outline)
            Location = bounds.Location
            Size = bounds.Size
        End Sub
    End Class

    Namespace Formatters
        Public Class XmpFormatter
            ''' <summary>True (the default): the xmpmeta element is wrapped in the xpacket header and trailer.</summary>
            Public Property CreateXmpPacket As Boolean = True
        End Class
    End Namespace
End Namespace

Namespace Global.Atalasoft.Annotate.UI
    Public Class AnnotationController
        Implements IDisposable
        Public ReadOnly Property Layers As New List(Of LayerAnnotation)
        Public Property CurrentLayer As LayerAnnotation

        ''' <summary>The layers' rectangles as XMP (layout at the top of this file), UTF-8.</summary>
        Public Function Save(formatter As Formatters.XmpFormatter) As Byte()
            Dim meta As XElement =
                <x:xmpmeta>
                    <rdf:RDF>
                        <rdf:Description rdf:about="">
                            <ann:layers rdf:parseType="Literal">
                                <%= From layer In Layers Select
                                    <ann:layer>
                                        <%= From r In layer.Items Select
                                            <ann:rectangle x=<%= r.Location.X %> y=<%= r.Location.Y %>
                                                width=<%= r.Size.Width %> height=<%= r.Size.Height %>
                                                fill=<%= If(r.Fill Is Nothing, Nothing, "#" & (r.Fill.Color.ToArgb() And &HFFFFFF).ToString("X6")) %>/> %>
                                    </ann:layer> %>
                            </ann:layers>
                        </rdf:Description>
                    </rdf:RDF>
                </x:xmpmeta>
            Dim packet As String = meta.ToString()
            If formatter.CreateXmpPacket Then
                packet = "<?xpacket begin=""" & ChrW(&HFEFF) & """ id=""W5M0MpCehiHzreSzNTczkc9d""?>" & vbLf & packet & vbLf & "<?xpacket end=""w""?>"
            End If
            Return Text.Encoding.UTF8.GetBytes(packet)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Layers.Clear()
        End Sub
    End Class

    Public Class AnnotateViewer
        Implements IDisposable
        Public ReadOnly Property Annotations As New AnnotationController
        Public Property Image As Global.Atalasoft.Imaging.AtalaImage

        Public Sub Open(path As String)
            Image = New Global.Atalasoft.Imaging.AtalaImage(path, 0, Nothing)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If Image IsNot Nothing Then Image.Dispose()
            Annotations.Dispose()
        End Sub
    End Class
End Namespace
