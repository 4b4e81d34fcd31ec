' Builds a layered-image project from PNG files and Photoshop documents and writes it out as a
' text project file plus one PNG per layer. Each loaded image or group marker becomes both a CBmp
' in Pics and a row in the DataTable bound to dgvPics, linked by a shared serial key. The grid
' holds the editable state (visibility, group type, drag offsets), while Pics holds the bitmaps
' and positions. Loading goes through SetImageFile, after which ColorSet, ViewChange and a repaint
' bring the grid and preview into step. picPics_Paint and SaveMoho both walk the grid rows from
' last to first, so the current grid order decides drawing order and group nesting.
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Runtime.InteropServices.Marshal

Public Class frmMain
    ''' <summary>
    ''' One entry per grid row. TrimRect is the image's rectangle in document pixels after trimming
    ''' and the layer position. SrcSize is the full PNG size and stays empty for PSD entries. Image
    ''' is Nothing on group marker rows.
    ''' </summary>
    Public Class CBmp
        Public key As String
        Public [File] As String
        Public SetType As eSetType
        Public Level As Integer
        Public Layer As String
        Public Blend As String
        Public Opacity As Single
        Public Image As Bitmap
        Public TrimRect As Rectangle
        Public SrcSize As Size
    End Class
    ''' <summary>
    ''' Source of row keys: incremented before each row is added, so keys run "1", "2", ... and
    ''' return to 0 only in Load and btnReset.
    ''' </summary>
    Private SerialNum As Integer = 0
    ''' <summary>
    ''' CBmp objects by key. As a SortedList of strings its own order is textual ("10" before "2"),
    ''' so every display and export order comes from the grid, not from this list.
    ''' </summary>
    Private Pics As New SortedList()
    ''' <summary>
    ''' Backing store of dgvPics; rows are added here, never to the grid directly.
    ''' </summary>
    Private tbl As DataTable
    ''' <summary>
    ''' Folder of the last file chosen in btnInput, used to open the next dialog there.
    ''' </summary>
    Private Path As String = ""

    ''' <summary>
    ''' Index of each column as created in frmMain_Load. Cells and columns are reached by these
    ''' indices, so the column order must stay in step.
    ''' </summary>
    Private Const CELL_Key As Integer = 0
    Private Const CELL_Visible As Integer = 1
    Private Const CELL_Type As Integer = 2
    Private Const CELL_Num As Integer = 3
    Private Const CELL_File As Integer = 4
    Private Const CELL_Level As Integer = 5
    Private Const CELL_Layer As Integer = 6
    Private Const CELL_Blend As Integer = 7
    Private Const CELL_Opacity As Integer = 8
    Private Const CELL_X As Integer = 9
    Private Const CELL_Y As Integer = 10
    Private Const CELL_Width As Integer = 11
    Private Const CELL_Height As Integer = 12
    Private Const CELL_Source As Integer = 13
    Private Const CELL_OffsetX As Integer = 14
    Private Const CELL_OffsetY As Integer = 15

    ''' <summary>
    ''' Role of a row: none is an image layer, setin opens a group (Level shown with "&gt;"), setout
    ''' closes one (Level shown with "&lt;").
    ''' </summary>
    Public Enum eSetType
        none
        setin
        setout
    End Enum

#Region "Load"
    ''' <summary>
    ''' Builds the table columns in CELL_ order and binds the table. It then swaps the Type text
    ''' column for a combo column and sorts by Num, so rows start in load order. Auto-sizing is off
    ''' while binding and turned back on at the end.
    ''' </summary>
    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        SerialNum = 0
        numDocWidth.Value = 0
        numDocHeight.Value = 0
        picPics.AllowDrop = True
        pnlPics.AllowDrop = True

        'テーブルを作成する
        tbl = New DataTable("InputData") ' Create Title
        tbl.Columns.Add("Key", Type.GetType("System.String"))
        tbl.Columns.Add("Visible", Type.GetType("System.Boolean"))
        tbl.Columns.Add("Type", Type.GetType("System.String"))
        ' Num is numeric so the initial sort runs 1, 2, ... 10 rather than textually.
        tbl.Columns.Add("Num", Type.GetType("System.UInt32"))
        tbl.Columns.Add("File", Type.GetType("System.String"))
        ' Level is text so the ">" and "<" group markers can be appended to the number.
        tbl.Columns.Add("Level", Type.GetType("System.String"))
        tbl.Columns.Add("Layer", Type.GetType("System.String"))
        tbl.Columns.Add("Blend", Type.GetType("System.String"))
        tbl.Columns.Add("Opacity", Type.GetType("System.Single"))
        tbl.Columns.Add("X", Type.GetType("System.Int32"))
        tbl.Columns.Add("Y", Type.GetType("System.Int32"))
        tbl.Columns.Add("Width", Type.GetType("System.Int32"))
        tbl.Columns.Add("Height", Type.GetType("System.Int32"))
        tbl.Columns.Add("Source", Type.GetType("System.String"))
        tbl.Columns.Add("Offset.X", Type.GetType("System.Int32"))
        tbl.Columns.Add("Offset.Y", Type.GetType("System.Int32"))


        With Me.dgvPics
            .SuspendLayout()

            .DataSource = Nothing
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None

            .AlternatingRowsDefaultCellStyle.BackColor = Color.AliceBlue
            .DataSource = tbl

            With .ColumnHeadersDefaultCellStyle
                .BackColor = Color.Navy
                .ForeColor = Color.White
                .Font = New Font(.Font, FontStyle.Bold)
            End With

            ' SelectionModeプロパティに FullRowSelectを指定
            .SelectionMode = DataGridViewSelectionMode.FullRowSelect
            .EditMode = DataGridViewEditMode.EditOnEnter
            .ReadOnly = False
            .MultiSelect = True
            .AllowDrop = True
            .RowHeadersVisible = False

            .Columns(CELL_Key).Name = "Key"
            .Columns("Key").Visible = False
            .Columns(CELL_Visible).Name = "Visible"
            .Columns(CELL_Type).Name = "Type"
            .Columns(CELL_Num).Name = "Num"
            .Columns(CELL_File).Name = "File"
            .Columns(CELL_Level).Name = "Level"
            .Columns(CELL_Layer).Name = "Layer"
            .Columns(CELL_Blend).Name = "Blend"
            .Columns(CELL_Opacity).Name = "Opacity"
            ' Opacity is stored as 0 to 100 with fractions; this format shows it rounded, e.g.
            ' 50.196 as 50.
            .Columns("Opacity").DefaultCellStyle.Format = "0"
            .Columns(CELL_X).Name = "X"
            .Columns(CELL_Y).Name = "Y"
            .Columns(CELL_Width).Name = "Width"
            .Columns(CELL_Height).Name = "Height"
            .Columns(CELL_Source).Name = "Source"
            .Columns(CELL_OffsetX).Name = "Offset.X"
            .Columns(CELL_OffsetY).Name = "Offset.Y"

            ' The choices match the strings SaveMoho tests. A row loaded as an image gets "-" and
            ' a group opener gets "Group".
            Dim col As New DataGridViewComboBoxColumn
            col.Items.Add("-")
            col.Items.Add("Bone")
            col.Items.Add("Group")
            col.Items.Add("Switch")
            col.DataPropertyName = "Type"
            ' Inserting the combo column at Type's index before removing the text column keeps
            ' Type at index 2, so CELL_Type still matches. The name is set
            ' only after Remove, so that Remove("Type") finds the old column rather than the new
            ' one.
            .Columns.Insert(.Columns("Type").Index, col)
            .Columns.Remove("Type")
            col.Name = "Type"

            .Sort(.Columns(CELL_Num), System.ComponentModel.ListSortDirection.Ascending)
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCells

            .ResumeLayout(True)
        End With
    End Sub

    ''' <summary>
    ''' Allows edits only in Visible and, on group-opening rows (Level containing "&gt;"), in Type.
    ''' Every other edit is cancelled and ended, so the cell leaves edit mode at once.
    ''' </summary>
    Private Sub dgvPics_CellBeginEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles dgvPics.CellBeginEdit
        Try
            Dim s As String = CStr(dgvPics.Rows(e.RowIndex).Cells(CELL_Level).Value)

            If e.ColumnIndex = CELL_Visible Or (e.ColumnIndex = CELL_Type And (s.Contains(">"))) Then
                e.Cancel = False
            Else
                e.Cancel = True
                dgvPics.EndEdit()
                pnlPics.Refresh()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' For the same cells that CellBeginEdit allows, commits the value right away and repaints, so
    ''' toggling Visible shows in the preview without leaving the cell. A click on a header has
    ''' RowIndex -1; the row lookup then throws and the empty Catch ignores it.
    ''' </summary>
    Private Sub dgvPics_CellClick(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles dgvPics.CellClick
        Try
            Dim s As String = CStr(dgvPics.Rows(e.RowIndex).Cells(CELL_Level).Value)

            If e.ColumnIndex = CELL_Visible Or (e.ColumnIndex = CELL_Type And s.Contains(">")) Then
                dgvPics.CommitEdit(DataGridViewDataErrorContexts.Commit)
                pnlPics.Refresh()
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Commits a checkbox or combo change as soon as the cell is dirty, so the bound DataRow and
    ''' the preview see it at once. The call into the selection handler only repaints.
    ''' </summary>
    Private Sub dgvPics_CurrentCellDirtyStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvPics.CurrentCellDirtyStateChanged
        dgvPics.CommitEdit(DataGridViewDataErrorContexts.Commit)
        dgvPics_SelectionChanged(sender, Nothing)
    End Sub

    ''' <summary>
    ''' Adds a trailing backslash unless one is already there, e.g. "C:\work" gives "C:\work\".
    ''' Empty input comes back unchanged.
    ''' </summary>
    Public Function YenMark(ByVal txt As String) As String
        If txt.Length = 0 Then
            Return txt
        End If
        If txt.Substring(txt.Length - 1) = "\" Then
            Return txt
        Else
            Return txt & "\"
        End If
    End Function

    ''' <summary>
    ''' Folder of the running assembly, with a trailing backslash.
    ''' </summary>
    Public Function GetAppPath() As String
        Return YenMark(System.IO.Path.GetDirectoryName( _
            System.Reflection.Assembly.GetExecutingAssembly().Location))
    End Function
#End Region

#Region "Input file"
    ''' <summary>
    ''' Loads every file picked, then refreshes colours, column widths, document size and preview
    ''' once for the whole batch.
    ''' </summary>
    Private Sub btnInput_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnInput.Click
        Dim OpenDlg As New OpenFileDialog()

        OpenDlg.Filter = "Image File(*.png;*.psd)|*.png;*.psd|PNG File(*.png)|*.png|PhotoShop File(*.psd)|*.psd|All(*.*)|*.*"
        OpenDlg.Multiselect = True
        ' A folder plus a wildcard as the file name opens the dialog in the last used folder.
        OpenDlg.FileName = Me.YenMark(Path) & "*.png;*.psd"

        If OpenDlg.ShowDialog(Me) = DialogResult.OK Then
            Dim file As String
            Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
            ' Remembers the folder of the first selected file.
            Path = System.IO.Path.GetDirectoryName(OpenDlg.FileName)

            With Me.dgvPics
                .SuspendLayout()
                ' Auto-sizing is off during the batch so that each added row does not trigger a
                ' resize.
                .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            End With

            For Each file In OpenDlg.FileNames
                SetImageFile(file)
            Next

            With Me.dgvPics
                .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
                .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCells
                .ResumeLayout(True)
            End With

            ColorSet()
            dgvPics.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.DisplayedCells)
            ViewChange()
            pnlPics.Refresh()

            Cursor.Current = System.Windows.Forms.Cursors.Default
        End If
        OpenDlg.Dispose()
    End Sub

    ''' <summary>
    ''' Accepts only file drops, on the grid, the panel and the preview.
    ''' </summary>
    Private Sub _DragEnter(ByVal sender As Object, ByVal e As DragEventArgs) Handles dgvPics.DragEnter, pnlPics.DragEnter, picPics.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Dropped folders are expanded one level only: files directly inside are loaded, subfolders
    ''' are not. Files that are neither .png nor .psd pass through SetImageFile without adding a
    ''' row.
    ''' </summary>
    Private Sub _DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles dgvPics.DragDrop, pnlPics.DragDrop, picPics.DragDrop
        Cursor.Current = System.Windows.Forms.Cursors.WaitCursor
        Dim xs As String() = CType(e.Data.GetData(DataFormats.FileDrop, False), String())
        Dim x As String

        With Me.dgvPics
            .SuspendLayout()
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        End With

        For Each x In xs
            If IO.Directory.Exists(x) Then
                Dim FileNames() As String = IO.Directory.GetFiles(x)
                Dim file As String
                For Each file In FileNames
                    SetImageFile(file)
                Next
            Else
                SetImageFile(x)
            End If
        Next

        With Me.dgvPics
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.DisplayedCells
            .ResumeLayout(True)
        End With

        ColorSet()
        dgvPics.AutoResizeColumns(DataGridViewAutoSizeColumnsMode.DisplayedCells)
        ViewChange()
        pnlPics.Refresh()
        Cursor.Current = System.Windows.Forms.Cursors.Default
    End Sub

    ''' <summary>
    ''' Colours rows by their Level marker. Group openers get a white Type cell (the one Type cell
    ''' left editable) with blue Level and Layer text. Closers get a gray Type cell with red text,
    ''' and image rows a light gray Type cell. It runs over all rows, so it is called after each
    ''' load batch.
    ''' </summary>
    Private Sub ColorSet()
        With Me.dgvPics
            .SuspendLayout()

            For Each r As DataGridViewRow In Me.dgvPics.Rows
                Dim s As String = CStr(r.Cells(CELL_Level).Value)

                If s.Contains(">") Then
                    r.Cells(CELL_Type).Style.BackColor = Color.White
                    r.Cells(CELL_Level).Style.ForeColor = Color.Blue
                    r.Cells(CELL_Layer).Style.ForeColor = Color.Blue
                ElseIf s.Contains("<") Then
                    r.Cells(CELL_Type).Style.BackColor = Color.Gray
                    r.Cells(CELL_Level).Style.ForeColor = Color.Red
                    r.Cells(CELL_Layer).Style.ForeColor = Color.Red
                Else
                    r.Cells(CELL_Type).Style.BackColor = Color.LightGray
                End If
            Next

            .ResumeLayout(True)
        End With
    End Sub

    ''' <summary>
    ''' Turns one file into rows. A PNG gives one row at 0,0. A PSD first grows the document size to
    ''' its header. It then adds its composite image when it has no layers, or else one row per
    ''' layer, walking the layer list from the last index to the first.
    ''' </summary>
    Private Sub SetImageFile(ByVal file As String)
        Dim fname As String = ""
        Dim Layer As String
        Dim Blend As String
        Dim Opacity As Single
        Dim Stype As eSetType
        Dim Level As Integer
        Dim bVisible As Boolean
        Dim X As Integer
        Dim Y As Integer
        Dim bmp As Bitmap = Nothing
        ' Defaults used for a PNG and for a layerless PSD.
        Layer = ""
        Blend = "Normal"
        Opacity = 100.0
        bVisible = True
        X = 0
        Y = 0
        Stype = eSetType.none
        Level = 1

        ' LCase makes the extension test case-insensitive, so .PNG matches too.
        If LCase(System.IO.Path.GetExtension(file)) = ".png" Then
            fname = System.IO.Path.GetFileNameWithoutExtension(file)
            ' ReadBitmap returns Nothing on failure, and the inner SetImageFile then adds no row.
            bmp = ReadBitmap(file)
            SetImageFile(False, bmp, fname, System.IO.Path.GetFileNameWithoutExtension(file), _
            Stype, Level, Layer, Blend, Opacity, bVisible, X, Y)
        ElseIf LCase(System.IO.Path.GetExtension(file)) = ".psd" Then
            Dim photoshop As New Endogine.Codecs.Photoshop.Document(file)
            Dim w As Integer = CType(photoshop.Header.Columns, Integer)
            Dim h As Integer = CType(photoshop.Header.Rows, Integer)

            If numDocWidth.Value < w Then numDocWidth.Value = w
            If numDocHeight.Value < h Then numDocHeight.Value = h

            If photoshop.Layers.Count = 0 Then
                fname = System.IO.Path.GetFileNameWithoutExtension(file)
                bmp = photoshop.GlobalImage.Bitmap
                SetImageFile(True, bmp, fname, System.IO.Path.GetFileNameWithoutExtension(file), _
                Stype, Level, Layer, Blend, Opacity, bVisible, X, Y)
            Else
                ' Level is carried across layers, not reset, so it tracks group depth through the
                ' list.
                For ii As Integer = photoshop.Layers.Count - 1 To 0 Step -1
                    Dim l As Endogine.Codecs.Photoshop.Layer = photoshop.Layers(ii)
                    fname = System.IO.Path.GetFileNameWithoutExtension(file) & "_" & l.Name
                    Layer = l.Name
                    Blend = l.BlendKey
                    bmp = l.Bitmap
                    ' Layer opacity 0-255 is scaled to 0-100, e.g. 128 gives about 50.2.
                    Opacity = l.Opacity * 100 / 255
                    bVisible = l.Visible
                    X = l.Rectangle.X
                    Y = l.Rectangle.Y
                    Stype = eSetType.none

                    ' A section divider resource marks a group row. Type 3 closes a group: Level
                    ' drops and the row becomes setout. Any other type opens one: Level rises and
                    ' the row becomes setin. Trace: an image at Level 1, then an opener shows
                    ' "2>", its layers carry Level 2, and a type 3 row shows "1<". A resource
                    ' tagged lsct that fails the cast is ignored, and the row stays an image.
                    If Not (l.ResourcesForXml Is Nothing) Then
                        For Each obj As Object In l.ResourcesForXml
                            If obj.tag = "lsct" Then
                                Try
                                    Select Case CType(obj, Endogine.Codecs.Photoshop.LayerResources.SectionDivider).Type
                                        Case 3
                                            Level -= 1
                                            Stype = eSetType.setout
                                        Case Else
                                            Level += 1
                                            Stype = eSetType.setin
                                    End Select

                                Catch ex As Exception

                                End Try
                            End If
                        Next
                    End If
                    SetImageFile(True, bmp, fname, System.IO.Path.GetFileNameWithoutExtension(file), _
                    Stype, Level, Layer, Blend, Opacity, bVisible, X, Y)

                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds one row and its CBmp. bPsd is False for a PNG, whose full size then grows the document;
    ''' a PSD has already sized it from its header. A group's opening or closing row has no image.
    ''' </summary>
    Private Sub SetImageFile(ByVal bPsd As Boolean, ByVal bmp As Bitmap, ByVal fname As String, ByVal Source As String, _
    ByVal Stype As eSetType, ByVal Level As Integer, ByVal Layer As String, ByVal Blend As String, _
    ByVal Opacity As Single, ByVal bVisible As Boolean, ByVal X As Integer, ByVal Y As Integer)
        Dim pic As New CBmp
        Dim sLevel As String = Level.ToString
        Dim GridType As String = "-"

        ' Image rows need a bitmap. Group marker rows are added with no image and an empty
        ' TrimRect.
        If Stype = eSetType.none Then
            If bmp Is Nothing Then Return
            ' With trimming on, only the part whose alpha exceeds numLimit is kept, and TrimRect
            ' is that part's place within the source image.
            If chkTrim.Checked Then
                pic.TrimRect = GetMinRect(bmp, numLimit.Value)
                ' No pixel above the limit leaves minX at Integer.MaxValue.
                If pic.TrimRect.X = Integer.MaxValue Then Return
                pic.Image = TrimBitmap(bmp, pic.TrimRect)
            Else
                pic.TrimRect = New Rectangle(0, 0, bmp.Width, bmp.Height)
                pic.Image = bmp
            End If
            ' Moves the rectangle to the layer's document position, e.g. a trim rect at (3,4) in a
            ' layer at (100,50) becomes (103,54).
            pic.TrimRect.Offset(X, Y)
            If bPsd = False Then pic.SrcSize = bmp.Size
        ElseIf Stype = eSetType.setin Then
            sLevel &= ">"
            GridType = "Group"
        Else
            sLevel &= "<"
        End If

        ' Key, Num and the Pics entry share one serial, so grid rows and CBmp objects can be
        ' matched both ways.
        SerialNum += 1
        pic.key = SerialNum.ToString
        pic.File = fname
        pic.SetType = Stype
        pic.Level = Level
        pic.Layer = Layer
        pic.Blend = Blend
        pic.Opacity = Opacity
        Pics.Add(pic.key, pic)

        ' The trailing 0, 0 are the drag offsets, kept only in the grid. X, Y, Width and Height
        ' show TrimRect.
        tbl.Rows.Add(pic.key, bVisible, GridType, SerialNum, fname, sLevel, Layer, Blend, Opacity, _
            pic.TrimRect.X, pic.TrimRect.Y, pic.TrimRect.Width, pic.TrimRect.Height, Source, 0, 0)
    End Sub

    ''' <summary>
    ''' Returns the grid row whose key cell matches case-insensitively, or Nothing.
    ''' </summary>
    Private Function SerchGridKey(ByVal key As String) As DataGridViewRow
        Dim r As DataGridViewRow
        For Each r In dgvPics.Rows
            If LCase(r.Cells(CELL_Key).Value) = LCase(key) Then
                Return r
            End If
        Next
        Return Nothing
    End Function
#End Region

#Region "View"
    ''' <summary>
    ''' Grows the document size to the largest PNG source size; PSD entries have an empty SrcSize
    ''' and add nothing. It then shows the preview at that size, or hides it and disables Save and
    ''' Reset when there is nothing to show. Setting a size raises ValueChanged, which calls this
    ''' again; the second pass finds nothing to grow.
    ''' </summary>
    Private Sub ViewChange()
        Dim bmp As CBmp

        For Each bmp In Pics.Values
            If (numDocWidth.Value < bmp.SrcSize.Width) Then
                numDocWidth.Value = bmp.SrcSize.Width
            End If
            If (numDocHeight.Value < bmp.SrcSize.Height) Then
                numDocHeight.Value = bmp.SrcSize.Height
            End If
        Next

        If Pics.Count = 0 OrElse numDocWidth.Value = 0 Or numDocHeight.Value = 0 Then
            picPics.Visible = False
            btnSave.Enabled = False
            btnReset.Enabled = False
        Else
            ' The preview box is sized to the document, so one document pixel is one preview
            ' pixel.
            picPics.Size = New Size(Convert.ToInt32(numDocWidth.Value), Convert.ToInt32(numDocHeight.Value))
            picPics.Visible = True
            btnSave.Enabled = True
            btnReset.Enabled = True
        End If
    End Sub
#End Region

#Region "Output file"
    ''' <summary>
    ''' Suggests a project name from the first grid row's File value.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSave.Click
        Dim SFileDlg As New SaveFileDialog()

        SFileDlg.Filter = "Project file(*.anme)|*.anme|Project file(*.moho)|*.moho"
        SFileDlg.FileName = dgvPics.Rows(0).Cells(CELL_File).Value & ".anme"

        If SFileDlg.ShowDialog(Me) = DialogResult.OK Then
            SaveMoho(SFileDlg.FileName)
        End If
        SFileDlg.Dispose()
    End Sub
#End Region

#Region "Image resize"
    ''' <summary>
    ''' Returns Nothing instead of throwing for an unreadable image.
    ''' </summary>
    Private Function ReadBitmap(ByVal [filename] As String) As Bitmap
        Try
            Return New Bitmap([filename])
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region


#Region "DataGridView"
    Private Sub dgvPics_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvPics.SelectionChanged
        pnlPics.Refresh()
    End Sub

    Private Sub dgvPics_Sorted(ByVal sender As Object, ByVal e As System.EventArgs) Handles dgvPics.Sorted
        pnlPics.Refresh()
    End Sub

    ''' <summary>
    ''' All three grid events only repaint, because paint reads order, selection and visibility
    ''' straight from the grid.
    ''' </summary>
    Private Sub dgvPics_RowsRemoved(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewRowsRemovedEventArgs) Handles dgvPics.RowsRemoved
        pnlPics.Refresh()
    End Sub
#End Region

#Region "pictureBox"
    ''' <summary>
    ''' Switching between the whole view and the selection view needs only a repaint.
    ''' </summary>
    Private Sub chkSelected_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles chkSelected.CheckedChanged
        pnlPics.Refresh()
    End Sub

    ''' <summary>
    ''' Changing the document size resizes the preview through ViewChange.
    ''' </summary>
    Private Sub numDocWidth_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numDocWidth.ValueChanged
        ViewChange()
        pnlPics.Refresh()
    End Sub

    Private Sub numDocHeight_ValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles numDocHeight.ValueChanged
        ViewChange()
        pnlPics.Refresh()
    End Sub

    ''' <summary>
    ''' Draws every image row in reverse grid order, so row 0 lands on top. With chkSelected off or
    ''' no rows selected, visible rows draw at their own opacity. Otherwise selected rows draw at
    ''' full layer opacity with a blue frame, which appears even when the row is hidden. Other
    ''' visible rows draw at a quarter of their opacity, e.g. opacity 80 draws at 0.8 when selected
    ''' and 0.2 when not.
    ''' </summary>
    Private Sub picPics_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles picPics.Paint
        If Me.dgvPics.Rows.Count = 0 Then Return

        Dim cm As System.Drawing.Imaging.ColorMatrix
        Dim im As System.Drawing.Imaging.ImageAttributes
        Dim cmv As System.Drawing.Imaging.ColorMatrix
        Dim imv As System.Drawing.Imaging.ImageAttributes

        For i As Integer = Me.dgvPics.Rows.Count - 1 To 0 Step -1
            Dim r As DataGridViewRow = Me.dgvPics.Rows(i)
            Dim key As String = CType(r.Cells(CELL_Key).Value, String)
            ' Keys missing from Pics belong to rows whose CBmp was already removed.
            If Pics.ContainsKey(key) = False Then Continue For

            Dim bmp As CBmp = CType(Pics(key), CBmp)
            ' Group marker rows have no image and are skipped.
            If bmp.Image Is Nothing Then Continue For
            If bmp.Image.Width = 0 Or bmp.Image.Height = 0 Then Continue For
            Dim bVisible As Boolean = CType(r.Cells(CELL_Visible).Value, Boolean)
            ' Opacity 0-100 becomes the 0-1 alpha scale of the colour matrix.
            Dim op As Single = bmp.Opacity / 100

            ' Drag offsets live only in the grid and are added to TrimRect at draw time.
            Dim offset_x As Integer = CType(dgvPics.Rows(i).Cells(CELL_OffsetX).Value, Integer)
            Dim offset_y As Integer = CType(dgvPics.Rows(i).Cells(CELL_OffsetY).Value, Integer)

            ' Identity matrix with alpha scaled to a quarter, used for unselected rows in the
            ' selection view.
            cmv = New System.Drawing.Imaging.ColorMatrix
            cmv.Matrix00 = 1
            cmv.Matrix11 = 1
            cmv.Matrix22 = 1
            cmv.Matrix33 = op * 0.25 ' Alpha
            cmv.Matrix44 = 1

            imv = New System.Drawing.Imaging.ImageAttributes
            imv.SetColorMatrix(cmv)

            cm = New System.Drawing.Imaging.ColorMatrix
            cm.Matrix00 = 1
            cm.Matrix11 = 1
            cm.Matrix22 = 1
            cm.Matrix33 = op ' Alpha
            cm.Matrix44 = 1

            im = New System.Drawing.Imaging.ImageAttributes
            im.SetColorMatrix(cm)

            If chkSelected.Checked = False Or Me.dgvPics.SelectedRows.Count = 0 Then
                If bVisible = False Then
                    imv.Dispose()
                    im.Dispose()
                    Continue For
                End If
                ' The source rectangle starts at 0,0 because Image is already trimmed, so
                ' TrimRect's width and height equal the image size.
                e.Graphics.DrawImage(bmp.Image, New Rectangle(bmp.TrimRect.X + offset_x, bmp.TrimRect.Y + offset_y, bmp.TrimRect.Width, bmp.TrimRect.Height), 0, 0, bmp.TrimRect.Width, bmp.TrimRect.Height, GraphicsUnit.Pixel, im)
            Else
                If r.Selected Then
                    If bVisible = True Then
                        e.Graphics.DrawImage(bmp.Image, New Rectangle(bmp.TrimRect.X + offset_x, bmp.TrimRect.Y + offset_y, bmp.TrimRect.Width, bmp.TrimRect.Height), 0, 0, bmp.TrimRect.Width, bmp.TrimRect.Height, GraphicsUnit.Pixel, im)
                    End If
                    e.Graphics.DrawRectangle(System.Drawing.Pens.Blue, New Rectangle(bmp.TrimRect.X + offset_x, bmp.TrimRect.Y + offset_y, bmp.TrimRect.Width, bmp.TrimRect.Height))
                Else
                    If bVisible = True Then
                        e.Graphics.DrawImage(bmp.Image, New Rectangle(bmp.TrimRect.X + offset_x, bmp.TrimRect.Y + offset_y, bmp.TrimRect.Width, bmp.TrimRect.Height), 0, 0, bmp.TrimRect.Width, bmp.TrimRect.Height, GraphicsUnit.Pixel, imv)
                    End If
                End If
            End If
            ' Attributes are made for each row and disposed here or just before Continue.
            imv.Dispose()
            im.Dispose()
        Next i
    End Sub
#End Region

#Region "Context"
    ''' <summary>
    ''' The context menu opens only when rows are selected.
    ''' </summary>
    Private Sub ContextMenuStrip1_Opening(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles ContextMenuStrip1.Opening
        e.Cancel = (Me.dgvPics.SelectedRows.Count = 0)
    End Sub

    ''' <summary>
    ''' First disposes each selected row's image and removes its CBmp, then deletes the bound table
    ''' rows. Paint and export skip any key that is absent from Pics.
    ''' </summary>
    Private Sub mnuDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mnuDelete.Click
        Dim key As String
        If Me.dgvPics.SelectedRows.Count = 0 Then Return

        For Each r As DataGridViewRow In Me.dgvPics.SelectedRows
            key = CType(r.Cells(CELL_Key).Value, String)
            If (Pics.ContainsKey(key) = False) Then Continue For
            Dim bmp As CBmp = CType(Pics.Item(key), CBmp)
            If bmp.Image IsNot Nothing Then bmp.Image.Dispose()
            bmp = Nothing
            Pics.Remove(key)
        Next

        For Each r As DataGridViewRow In Me.dgvPics.SelectedRows
            ' Deleting through the DataRowView removes the row from tbl, and with it from the
            ' grid.
            CType(r.DataBoundItem, DataRowView).Delete()
        Next

        ' Recomputes the document state; with Pics empty this hides the preview and disables Save
        ' and Reset.
        ViewChange()

    End Sub

    ''' <summary>
    ''' Clears the drag offsets of the selected rows, putting their images back at TrimRect.
    ''' </summary>
    Private Sub mmnuReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles mmnuReset.Click
        If Me.dgvPics.SelectedRows.Count = 0 Then Return

        For Each r As DataGridViewRow In Me.dgvPics.SelectedRows
            r.Cells(CELL_OffsetX).Value = 0
            r.Cells(CELL_OffsetY).Value = 0
        Next
        Me.picPics.Refresh()
    End Sub
#End Region

#Region "Image Trim"
    ''' <summary>
    ''' Finds the smallest rectangle holding every pixel whose alpha exceeds limit. Pixels are
    ''' copied out as 32bpp ARGB, where alpha is the fourth byte of each pixel (offset 3).
    ''' bytesPerPixel is Stride over Width, which is 4 for this format. Example: opaque pixels in
    ''' columns 3 to 7 and rows 2 to 4 give X 3, Y 2, Width 5, Height 3. With no pixel above limit,
    ''' minX stays Integer.MaxValue, which is what the caller checks.
    ''' </summary>
    Private Function GetMinRect(ByRef bmp As Bitmap, ByVal limit As Integer) As Rectangle
        Dim w As Integer = bmp.Width
        Dim h As Integer = bmp.Height
        Dim minX As Integer = Integer.MaxValue
        Dim minY As Integer = Integer.MaxValue
        Dim maxX As Integer = Integer.MinValue
        Dim maxY As Integer = Integer.MinValue

        Dim iOffset As Integer
        Dim scanData As IntPtr
        Dim data As BitmapData = bmp.LockBits(New Rectangle(0, 0, w, h), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        scanData = data.Scan0
        Dim stride As Integer = data.Stride
        Dim bytesPerPixel As Integer = CType((data.Stride / data.Width), Integer)
        Dim imageBytesCount As Integer = data.Height * data.Stride
        Dim Pixels(imageBytesCount - 1) As Byte
        ' Copies the locked pixels into a managed array so the bits can be unlocked before
        ' scanning.
        Copy(scanData, Pixels, 0, imageBytesCount)
        bmp.UnlockBits(data)

        For x As Integer = 0 To w - 1
            For y As Integer = 0 To h - 1
                iOffset = stride * y + x * bytesPerPixel
                ' The test is strictly greater, so a limit of 0 keeps every pixel that is not
                ' fully transparent.
                If Pixels(iOffset + 3) > limit Then
                    minX = Math.Min(minX, x)
                    minY = Math.Min(minY, y)
                    maxX = Math.Max(maxX, x)
                    maxY = Math.Max(maxY, y)
                End If
            Next
        Next
        Return Rectangle.FromLTRB(minX, minY, maxX + 1, maxY + 1)
    End Function

    ''' <summary>
    ''' Copies rect out of src into a new 32bpp ARGB bitmap of rect's size, placed at 0,0.
    ''' </summary>
    Private Function TrimBitmap(ByRef src As Bitmap, ByVal rect As Rectangle) As Bitmap
        Dim bmp As New Bitmap(rect.Width, rect.Height, Imaging.PixelFormat.Format32bppArgb)
        Dim g As System.Drawing.Graphics

        g = System.Drawing.Graphics.FromImage(bmp)
        g.DrawImage(src, New Rectangle(0, 0, rect.Width, rect.Height), rect, Drawing.GraphicsUnit.Pixel)
        g.Dispose()

        Return bmp
    End Function
#End Region

#Region "Save Moho File"
    ''' <summary>
    ''' Writes the project text file and, beside it, a folder of PNGs named after the file. Rows are
    ''' walked from last to first. A closing (setout) row opens a nested layer block, named and
    ''' typed after the nearest earlier opener one Level deeper. That opener's row later closes the
    ''' block with "}", so nesting follows the current grid order. Each image row is saved as a PNG
    ''' and written as a layer_type 2 block.
    ''' </summary>
    Private Function SaveMoho(ByVal mohoFile As String) As Boolean
        If Pics.Count = 0 Then Return False

        ' The bar's maximum counts every CBmp, but it advances only on image rows.
        ProgressBar1.Maximum = Pics.Count
        ProgressBar1.Value = 0
        ProgressBar1.Visible = True

        Dim writer As StreamWriter
        Try
            writer = New StreamWriter(mohoFile, False)
        Catch ex As Exception
            ProgressBar1.Visible = False
            MsgBox(ex.Message, MsgBoxStyle.Exclamation)
            Return False
        End Try

        ' Images go to a folder named after the project beside it, and the file refers to them as
        ' name/image.png.
        Dim fn As String = System.IO.Path.GetFileNameWithoutExtension(mohoFile)
        Dim imgDir As String = System.IO.Path.GetDirectoryName(mohoFile) & "\" & fn

        If IO.Directory.Exists(imgDir) = False Then
            IO.Directory.CreateDirectory(imgDir)
        End If

        writer.WriteLine("application/x-vnd.lm_mohodoc")
        writer.WriteLine("version 14")
        writer.WriteLine("### Created by the Export Layers To Pngs2Moho.")
        writer.WriteLine("")
        writer.WriteLine("### static values")
        writer.WriteLine("dimensions " & numDocWidth.Value & " " & numDocHeight.Value)
        writer.WriteLine("frame_range 1 72")
        writer.WriteLine("fps 24")
        writer.WriteLine("back_color 234 234 234 255")
        writer.WriteLine("")

        ' The outer layer type comes from the radio buttons: Group 3, Bone 4, Switch 5.
        If radGroup.Checked Then
            writer.WriteLine("layer_type 3")
        ElseIf radBone.Checked Then
            writer.WriteLine("layer_type 4")
        ElseIf radSwitch.Checked Then
            writer.WriteLine("layer_type 5")
        End If
        writer.WriteLine("{")
        writer.WriteLine(vbTab & "name """ & fn & """")
        writer.WriteLine(vbTab & "expanded true")

        For i As Integer = Me.dgvPics.Rows.Count - 1 To 0 Step -1
            Dim r As DataGridViewRow = Me.dgvPics.Rows(i)
            Dim key As String = CType(r.Cells(CELL_Key).Value, String)
            If Pics.ContainsKey(key) = False Then Continue For

            Dim bmp As CBmp = CType(Pics(key), CBmp)
            If bmp.SetType = eSetType.setout Then
                Dim name As String = bmp.Layer
                Dim [Type] As String = ""
                Dim visible As Boolean = True
                ' Searches upward for the opener whose Level is one more than this closer's, e.g.
                ' a "1<" row matches the nearest earlier "2>" row. Without a match the block keeps
                ' the closer's own Layer name, type 3 and visible.
                For ii As Integer = i - 1 To 0 Step -1
                    Dim r2 As DataGridViewRow = Me.dgvPics.Rows(ii)
                    Dim key2 As String = CType(r2.Cells(CELL_Key).Value, String)
                    If Pics.ContainsKey(key2) = False Then Continue For
                    Dim bmp2 As CBmp = CType(Pics(key2), CBmp)
                    If bmp2.SetType = eSetType.setin Then
                        If bmp2.Level = bmp.Level + 1 Then
                            name = bmp2.Layer
                            [Type] = CType(r2.Cells(CELL_Type).Value, String)
                            visible = CType(r2.Cells(CELL_Visible).Value, Boolean)
                            Exit For
                        End If
                    End If
                Next
                ' Only the opener's Type cell decides the block type; "Group" and "-" both give 3.
                Select Case [Type]
                    Case "Bone" : writer.WriteLine("layer_type 4")
                    Case "Switch" : writer.WriteLine("layer_type 5")
                    Case Else : writer.WriteLine("layer_type 3")
                End Select
                writer.WriteLine("{")
                writer.WriteLine(vbTab & "name """ & name & """")
                writer.WriteLine(vbTab & "expanded true")
                If visible = False Then
                    writer.WriteLine(vbTab & vbTab & "visible false")
                End If
            ElseIf bmp.SetType = eSetType.setin Then
                writer.WriteLine("}")
            Else
                If bmp.Image Is Nothing Then Continue For
                If bmp.Image.Width = 0 Or bmp.Image.Height = 0 Then Continue For
                Dim offset_x As Integer = CType(dgvPics.Rows(i).Cells(CELL_OffsetX).Value, Integer)
                Dim offset_y As Integer = CType(dgvPics.Rows(i).Cells(CELL_OffsetY).Value, Integer)

                ' Picks the first free name: layer.png, then layer_2.png, layer_3.png and so on,
                ' so existing files in the folder, including those from an earlier save, are not
                ' overwritten.
                Dim m As Integer = 1
                Dim tmp As String
                Do
                    tmp = System.IO.Path.GetDirectoryName(mohoFile) & "\" & fn & "\"
                    If bmp.Layer = "" Then
                        tmp &= LayerFileName(bmp.File) & IIf(m = 1, "", m.ToString("_0")) & ".png"
                    Else
                        tmp &= LayerFileName(bmp.Layer) & IIf(m = 1, "", m.ToString("_0")) & ".png"
                    End If
                    If File.Exists(tmp) = False Then
                        Exit Do
                    End If
                    m = m + 1
                Loop

                SaveImage(bmp.Image, tmp)

                writer.WriteLine(vbTab & "layer_type 2")
                writer.WriteLine(vbTab & "{")
                If bmp.Layer = "" Then
                    writer.WriteLine(vbTab & vbTab & "name """ & bmp.File & """")
                Else
                    writer.WriteLine(vbTab & vbTab & "name """ & bmp.Layer & """")
                End If
                If r.Cells(CELL_Visible).Value = False Then
                    writer.WriteLine(vbTab & vbTab & "visible false")
                End If


                ' Blend names map to the numbers here; any other name writes 0, the same as
                ' Normal.
                Select Case bmp.Blend
                    Case "Normal" : writer.WriteLine(vbTab & vbTab & "blend_mode 0")
                    Case "Multiply" : writer.WriteLine(vbTab & vbTab & "blend_mode 1")
                    Case "Screen" : writer.WriteLine(vbTab & vbTab & "blend_mode 2")
                    Case "Overlay" : writer.WriteLine(vbTab & vbTab & "blend_mode 3")
                    Case "Difference" : writer.WriteLine(vbTab & vbTab & "blend_mode 4")
                    Case "Exclusion" : writer.WriteLine(vbTab & vbTab & "blend_mode 5")
                    Case "Hue" : writer.WriteLine(vbTab & vbTab & "blend_mode 6")
                    Case "Saturation" : writer.WriteLine(vbTab & vbTab & "blend_mode 7")
                    Case "Color" : writer.WriteLine(vbTab & vbTab & "blend_mode 8")
                    Case "Luminosity" : writer.WriteLine(vbTab & vbTab & "blend_mode 9")
                    Case Else : writer.WriteLine(vbTab & vbTab & "blend_mode 0")
                End Select

                writer.WriteLine(vbTab & vbTab & "translation")
                writer.WriteLine(vbTab & vbTab & "[")
                writer.WriteLine(vbTab & vbTab & vbTab & "keys 1")
                Dim tx As Single
                Dim ty As Single
                ' Translation is the image centre in units where the document height spans 2, the
                ' centre is 0 and y points up. For an 800x600 document and a 200x100 image at
                ' (100,50): tx = -800/600 + 200/600 + 200/600 = -0.667, ty = 1 - 100/600 - 100/600
                ' = 0.667.
                tx = -numDocWidth.Value / numDocHeight.Value + (bmp.TrimRect.Width / numDocHeight.Value) + (2.0 * (bmp.TrimRect.X + offset_x)) / numDocHeight.Value
                ty = 1.0 - (bmp.TrimRect.Height / numDocHeight.Value) - (2.0 * (bmp.TrimRect.Y + offset_y) / numDocHeight.Value)

                ' Invariant culture keeps the decimal point a dot whatever the system locale.
                writer.WriteLine(vbTab & vbTab & vbTab & vbTab & "0 1 0.1 0.5 " & tx.ToString(Globalization.CultureInfo.InvariantCulture) & " " & ty.ToString(Globalization.CultureInfo.InvariantCulture) & " 0")
                writer.WriteLine(vbTab & vbTab & "]")
                writer.WriteLine(vbTab & vbTab & "### layer effects")
                ' Alpha is written only below 100, with two decimals, e.g. 50.196 gives 0.50.
                If bmp.Opacity < 100 Then
                    writer.WriteLine(vbTab & vbTab & "alpha")
                    writer.WriteLine(vbTab & vbTab & "[")
                    writer.WriteLine(vbTab & vbTab & vbTab & "keys 1")
                    writer.WriteLine(vbTab & vbTab & vbTab & vbTab & "0 1 0.1 0.5 " & (bmp.Opacity / 100).ToString("0.00", Globalization.CultureInfo.InvariantCulture))
                    writer.WriteLine(vbTab & vbTab & "]")
                End If
                writer.WriteLine(vbTab & vbTab & "### image layer values")
                writer.WriteLine(vbTab & vbTab & "image """ & fn & "/" & System.IO.Path.GetFileName(tmp) & """")
                ' Size in the same units as the translation: 200x100 pixels in a 600-high document
                ' gives 0.667 by 0.333.
                Dim w As Single = CType(2.0 * bmp.TrimRect.Width / numDocHeight.Value, Single)
                Dim h As Single = CType(2.0 * bmp.TrimRect.Height / numDocHeight.Value, Single)
                writer.WriteLine(vbTab & vbTab & "avi_alpha false")
                writer.WriteLine(vbTab & vbTab & "shape " & w.ToString(Globalization.CultureInfo.InvariantCulture) & " " & h.ToString(Globalization.CultureInfo.InvariantCulture))
                writer.WriteLine(vbTab & "}")
                writer.WriteLine("")
                ProgressBar1.Value += 1
                ' Lets the progress bar repaint during a long export.
                System.Windows.Forms.Application.DoEvents()
            End If
        Next i

        writer.WriteLine("}")

        writer.Close()
        ProgressBar1.Visible = False

    End Function

    ''' <summary>
    ''' Replaces each character not allowed in file names with an underscore, e.g. "a/b:c" becomes
    ''' "a_b_c".
    ''' </summary>
    Private Shared Function LayerFileName(ByVal name As String) As String
        For Each c As Char In System.IO.Path.GetInvalidFileNameChars()
            name = name.Replace(c, "_"c)
        Next
        Return name
    End Function

    ''' <summary>
    ''' Creates or overwrites Filename and writes img to it as PNG. It returns False only when the
    ''' file cannot be opened.
    ''' </summary>
    Public Shared Function SaveImage(ByRef img As Bitmap, ByVal Filename As String) As Boolean
        Dim image_file As FileStream

        Try
            image_file = New FileStream(Filename, FileMode.Create, FileAccess.Write)
        Catch
            Return False
        End Try

        SaveImage = SaveImage(img, image_file)
        image_file.Close()
        image_file.Dispose()
    End Function

    Private Shared Function SaveImage(ByRef img As Bitmap, ByRef fn As FileStream) As Boolean
        Dim parms As New EncoderParameters(1)
        ' Requests a colour depth of 32 bits from the PNG encoder.
        Dim paramQuality As New EncoderParameter(Encoder.ColorDepth, 32L)
        parms.Param(0) = paramQuality

        Dim info As ImageCodecInfo = GetEncoderInfo("image/png")
        img.Save(fn, info, parms)
        paramQuality.Dispose()
        parms.Dispose()
        Return True
    End Function

    ''' <summary>
    ''' Returns the first installed GDI+ encoder with that MIME type, or Nothing.
    ''' </summary>
    Public Shared Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo
        Dim codec As ImageCodecInfo
        For Each codec In ImageCodecInfo.GetImageEncoders()
            If codec.MimeType = mimeType Then
                Return codec
            End If
        Next codec
        Return Nothing
    End Function
#End Region


#Region "PictureBox: Drug & Drop"
    ''' <summary>
    ''' Last mouse position seen during a drag, in preview pixels.
    ''' </summary>
    Dim ox, oy As Integer
    ''' <summary>
    ''' A drag starts only in the selection view and only with the left button.
    ''' </summary>
    Private Sub picPics_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picPics.MouseDown
        If chkSelected.Checked = False Then Return
        If e.Button <> Windows.Forms.MouseButtons.Left Then Return
        ox = e.X
        oy = e.Y
    End Sub

    ''' <summary>
    ''' Adds the movement since the last event to the offsets of every selected row, then makes this
    ''' position the new start. Example: down at (10,10) and a move to (15,12) adds 5 and 2. Only
    ''' the grid offsets change, not TrimRect, so the reset menu can undo a drag.
    ''' </summary>
    Private Sub picPics_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picPics.MouseMove
        Dim r As DataGridViewRow
        If chkSelected.Checked = False Then Return
        If e.Button <> Windows.Forms.MouseButtons.Left Then Return
        For Each r In dgvPics.SelectedRows
            r.Cells(CELL_OffsetX).Value += e.X - ox
            r.Cells(CELL_OffsetY).Value += e.Y - oy
        Next
        ox = e.X
        oy = e.Y
        picPics.Refresh()
    End Sub
#End Region

#Region "Reset Btn"
    ''' <summary>
    ''' After confirmation, with No as the default button, disposes all images and empties Pics and
    ''' the table. Setting the sizes and SerialNum to 0 returns the form to its start state, so the
    ''' next key is "1" again.
    ''' </summary>
    Private Sub btnReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnReset.Click
        If MsgBox("Reset it?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question Or MsgBoxStyle.DefaultButton2) = MsgBoxResult.No Then Return

        For Each bmp As CBmp In Pics.Values
            If bmp.Image IsNot Nothing Then bmp.Image.Dispose()
        Next
        Pics.Clear()
        tbl.Rows.Clear()
        btnReset.Enabled = False
        btnSave.Enabled = False
        numDocWidth.Value = 0
        numDocHeight.Value = 0
        SerialNum = 0

        picPics.Refresh()
    End Sub
#End Region

End Class
