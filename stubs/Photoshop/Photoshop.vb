' Stand-in for the PSD reading library that src/frmMain.vb calls, which no registry serves: a small
' reader of its own, written from the PSD file format (RGB, 8 bits a channel, raw and RLE data),
' with only the members that frmMain uses.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Text

Namespace Endogine.Codecs.Photoshop
    Public Class Header
        Public Channels As Integer
        Public Rows As Integer
        Public Columns As Integer
    End Class

    Public Class ImageData
        Public Bitmap As Bitmap
    End Class

    Public Class Document
        Public Header As New Header
        Public Layers As New List(Of Layer)
        Public GlobalImage As New ImageData

        Public Sub New(ByVal path As String)
            Using r As New BinaryReader(File.OpenRead(path))
                r.ReadBytes(12) ' signature, version, reserved
                Header.Channels = ReadInt(r, 2)
                Header.Rows = ReadInt(r, 4)
                Header.Columns = ReadInt(r, 4)
                r.ReadBytes(4) ' depth, colour mode
                r.ReadBytes(ReadInt(r, 4)) ' colour mode data
                r.ReadBytes(ReadInt(r, 4)) ' image resources

                Dim sectionLength As Integer = ReadInt(r, 4)
                Dim sectionEnd As Long = r.BaseStream.Position + sectionLength
                If sectionLength > 0 AndAlso ReadInt(r, 4) > 0 Then
                    Dim count As Integer = Math.Abs(ReadInt(r, 2) << 16 >> 16)
                    For i As Integer = 1 To count
                        Layers.Add(New Layer(r))
                    Next
                    For Each l As Layer In Layers
                        l.ReadChannels(r)
                    Next
                End If
                r.BaseStream.Position = sectionEnd

                Dim ch As New Dictionary(Of Integer, Byte())
                Dim planes As Byte()() = ReadPlanes(r, Header.Channels, Header.Columns, Header.Rows)
                For c As Integer = 0 To Math.Min(Header.Channels, 4) - 1
                    ch(If(c = 3, -1, c)) = planes(c)
                Next
                GlobalImage.Bitmap = ToBitmap(Header.Columns, Header.Rows, ch)
            End Using
        End Sub

        ''' <summary>Reads an unsigned big-endian number of n bytes (n = 4 gives a signed Int32).</summary>
        Friend Shared Function ReadInt(ByVal r As BinaryReader, ByVal n As Integer) As Integer
            Dim v As Integer = 0
            For i As Integer = 1 To n
                v = (v << 8) Or r.ReadByte()
            Next
            Return v
        End Function

        ''' <summary>
        ''' Reads a compression field and then n planes of w x h bytes, raw (0) or PackBits-coded
        ''' rows (1) whose byte counts, for every row of every plane, come first.
        ''' </summary>
        Friend Shared Function ReadPlanes(ByVal r As BinaryReader, ByVal n As Integer, ByVal w As Integer, ByVal h As Integer) As Byte()()
            Dim compression As Integer = ReadInt(r, 2)
            Dim planes(n - 1)() As Byte
            Dim counts(n * h - 1) As Integer
            If compression = 1 Then
                For i As Integer = 0 To counts.Length - 1
                    counts(i) = ReadInt(r, 2)
                Next
            End If
            For c As Integer = 0 To n - 1
                If compression = 0 Then
                    planes(c) = r.ReadBytes(w * h)
                    Continue For
                End If
                planes(c) = New Byte(w * h - 1) {}
                For y As Integer = 0 To h - 1
                    Dim src As Byte() = r.ReadBytes(counts(c * h + y))
                    Dim dst As Integer = y * w
                    Dim p As Integer = 0
                    While p < src.Length
                        Dim k As Integer = CInt(src(p)) << 24 >> 24
                        p += 1
                        If k >= 0 Then
                            Array.Copy(src, p, planes(c), dst, k + 1)
                            p += k + 1
                            dst += k + 1
                        ElseIf k > -128 Then
                            For j As Integer = 0 To -k
                                planes(c)(dst + j) = src(p)
                            Next
                            p += 1
                            dst += 1 - k
                        End If
                    End While
                Next
            Next
            Return planes
        End Function

        ''' <summary>
        ''' Makes a 32bpp ARGB bitmap from the channels 0 red, 1 green, 2 blue and -1 transparency
        ''' (opaque where it is absent).
        ''' </summary>
        Friend Shared Function ToBitmap(ByVal w As Integer, ByVal h As Integer, ByVal ch As Dictionary(Of Integer, Byte())) As Bitmap
            Dim px(w * h * 4 - 1) As Byte
            For i As Integer = 0 To w * h - 1
                px(i * 4) = ch(2)(i)
                px(i * 4 + 1) = ch(1)(i)
                px(i * 4 + 2) = ch(0)(i)
                px(i * 4 + 3) = If(ch.ContainsKey(-1), ch(-1)(i), CByte(255))
            Next
            Dim bmp As New Bitmap(w, h, PixelFormat.Format32bppArgb)
            Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
            Runtime.InteropServices.Marshal.Copy(px, 0, data.Scan0, px.Length)
            bmp.UnlockBits(data)
            Return bmp
        End Function
    End Class

    Public Class Layer
        Public Name As String
        Public BlendKey As String
        Public Opacity As Integer
        Public Visible As Boolean
        Public Rectangle As Rectangle
        Public Bitmap As Bitmap
        Public ResourcesForXml As New List(Of LayerResources.SectionDivider)
        Private ChannelIds As New List(Of Integer)
        Private ChannelLengths As New List(Of Integer)

        Private Shared BlendNames As New Dictionary(Of String, String) From {
            {"norm", "Normal"}, {"mul ", "Multiply"}, {"scrn", "Screen"}, {"over", "Overlay"},
            {"diff", "Difference"}, {"smud", "Exclusion"}, {"hue ", "Hue"}, {"sat ", "Saturation"},
            {"colr", "Color"}, {"lum ", "Luminosity"}}

        ''' <summary>Reads one layer record.</summary>
        Friend Sub New(ByVal r As BinaryReader)
            Dim top As Integer = Document.ReadInt(r, 4)
            Dim left As Integer = Document.ReadInt(r, 4)
            Dim bottom As Integer = Document.ReadInt(r, 4)
            Dim right As Integer = Document.ReadInt(r, 4)
            Rectangle = Rectangle.FromLTRB(left, top, right, bottom)
            Dim channels As Integer = Document.ReadInt(r, 2)
            For i As Integer = 1 To channels
                ChannelIds.Add(Document.ReadInt(r, 2) << 16 >> 16)
                ChannelLengths.Add(Document.ReadInt(r, 4))
            Next
            r.ReadBytes(4) ' "8BIM"
            Dim key As String = Encoding.ASCII.GetString(r.ReadBytes(4))
            BlendKey = If(BlendNames.ContainsKey(key), BlendNames(key), key)
            Opacity = r.ReadByte()
            r.ReadByte() ' clipping
            Visible = (r.ReadByte() And 2) = 0
            r.ReadByte() ' filler
            Dim extraLength As Integer = Document.ReadInt(r, 4)
            Dim extraEnd As Long = r.BaseStream.Position + extraLength
            r.ReadBytes(Document.ReadInt(r, 4)) ' layer mask data
            r.ReadBytes(Document.ReadInt(r, 4)) ' blending ranges
            Dim nameLength As Integer = r.ReadByte()
            Name = Encoding.Default.GetString(r.ReadBytes(nameLength))
            r.ReadBytes(((nameLength + 4) And Not 3) - nameLength - 1)
            While r.BaseStream.Position < extraEnd
                r.ReadBytes(4) ' "8BIM" or "8B64"
                Dim tag As String = Encoding.ASCII.GetString(r.ReadBytes(4))
                Dim length As Integer = Document.ReadInt(r, 4)
                Dim blockEnd As Long = r.BaseStream.Position + length
                If tag = "lsct" Then
                    ResourcesForXml.Add(New LayerResources.SectionDivider With {.Type = Document.ReadInt(r, 4)})
                ElseIf tag = "luni" Then
                    Name = Encoding.BigEndianUnicode.GetString(r.ReadBytes(Document.ReadInt(r, 4) * 2))
                End If
                r.BaseStream.Position = blockEnd
            End While
            r.BaseStream.Position = extraEnd
        End Sub

        ''' <summary>Reads this layer's channel image data and makes Bitmap from it.</summary>
        Friend Sub ReadChannels(ByVal r As BinaryReader)
            Dim ch As New Dictionary(Of Integer, Byte())
            For i As Integer = 0 To ChannelIds.Count - 1
                Dim channelEnd As Long = r.BaseStream.Position + ChannelLengths(i)
                If ChannelIds(i) >= -1 Then
                    ch(ChannelIds(i)) = Document.ReadPlanes(r, 1, Rectangle.Width, Rectangle.Height)(0)
                End If
                r.BaseStream.Position = channelEnd
            Next
            If Rectangle.Width > 0 And Rectangle.Height > 0 Then
                Bitmap = Document.ToBitmap(Rectangle.Width, Rectangle.Height, ch)
            End If
        End Sub
    End Class

    Namespace LayerResources
        ''' <summary>A layer's section divider ("lsct"): Type 1 or 2 opens a group, 3 closes one.</summary>
        Public Class SectionDivider
            Public Tag As String = "lsct"
            Public Type As Integer
        End Class
    End Namespace
End Namespace
