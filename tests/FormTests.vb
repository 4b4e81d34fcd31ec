Imports System.IO
Imports System.Reflection

''' <summary>
''' Drives frmMain as its events do: the form is shown, so that frmMain_Load builds the grid, and
''' its private handlers are called through reflection.
''' </summary>
Public Class FormTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new FormTests for every test, so each test gets its own frmMain, shown in the
    ''' constructor and closed in Dispose, and nothing carries over between tests.
    ''' </summary>
    Private ReadOnly f As New ASPConv.frmMain
    Private ReadOnly dataDir As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data")

    Public Sub New()
        ' Showing the form runs its Load handler before any test body, so the grid and its columns
        ' exist when a test first reads them.
        f.Show()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        f.Close()
    End Sub

    ''' <summary>
    ''' Find with True also searches nested containers; a name that matches nothing makes the (0)
    ''' index throw, and a control of another type makes CType throw, so a renamed control fails at
    ''' lookup.
    ''' </summary>
    Private Function Ctl(Of T As Control)(ByVal name As String) As T
        Return CType(f.Controls.Find(name, True)(0), T)
    End Function

    Private ReadOnly Property Grid As DataGridView
        Get
            Return Ctl(Of DataGridView)("dgvPics")
        End Get
    End Property

    ''' <summary>
    ''' Only non-public instance methods are found; a handler made public gives Nothing here, and an
    ''' overloaded one makes GetMethod throw. Exceptions raised inside the handler arrive wrapped in
    ''' a TargetInvocationException.
    ''' </summary>
    Private Function Run(ByVal name As String, ParamArray args() As Object) As Object
        Return GetType(ASPConv.frmMain).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, args)
    End Function

    Private Sub Drop(ParamArray files() As String)
        ' Path.Combine returns the second path when it is rooted, so the absolute temporary folder
        ' passed in DroppedFolderGivesItsOwnPngAndPsdFiles goes through unchanged.
        Dim d As New DataObject(DataFormats.FileDrop, files.Select(Function(x) Path.Combine(dataDir, x)).ToArray())
        Run("_DragDrop", Grid, New DragEventArgs(d, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy))
    End Sub

    ''' <summary>The named cells of row i, joined with commas.</summary>
    Private Function Row(ByVal i As Integer, ParamArray names() As String) As String
        ' Convert.ToString turns an empty cell into "" and a Boolean into "True" or "False", which
        ' is how the expected strings spell them.
        Return String.Join(",", names.Select(Function(n) Convert.ToString(Grid.Rows(i).Cells(n).Value)))
    End Function

    Private Sub SelectRows(ParamArray rows() As Integer)
        Grid.ClearSelection()
        For Each i As Integer In rows
            Grid.Rows(i).Selected = True
        Next
    End Sub

    <Fact>
    Public Sub StartOpensTheFormWithItsResourcesAndGrid()
        Assert.NotNull(f.Icon)
        Assert.NotNull(Ctl(Of PictureBox)("picPics").BackgroundImage)
        ' Only visible columns are listed, in Columns order, so the expected string also pins that
        ' order.
        Assert.Equal("Visible Type Num File Level Layer Blend Opacity X Y Width Height Source Offset.X Offset.Y",
                     String.Join(" ", Grid.Columns.Cast(Of DataGridViewColumn).Where(Function(c) c.Visible).Select(Function(c) c.Name)))
        Assert.False(Ctl(Of Button)("btnSave").Enabled)
    End Sub

    <Fact>
    Public Sub DroppedPngsBecomeTrimmedRowsAndSizeTheDocument()
        ' Four files are dropped but two rows are expected: the unreadable png and the text file
        ' get no row.
        Drop("block.png", "ramp.png", "broken.png", "notes.txt")
        Assert.Equal(2, Grid.Rows.Count)
        ' Source holds the file name without its extension; the trimmed block sits at 5,6 and is
        ' 10 x 8.
        Assert.Equal("block,5,6,10,8,block", Row(0, "File", "X", "Y", "Width", "Height", "Source"))
        ' The ramp's alpha is 10 at x = 1: only alpha above the limit counts.
        Assert.Equal("ramp,2,0,24,12", Row(1, "File", "X", "Y", "Width", "Height"))
        ' The document takes 40 x 30, the untrimmed size of block.png, as
        ' WithTrimOffTheWholePngIsTaken shows.
        Assert.Equal("40,30", Ctl(Of NumericUpDown)("numDocWidth").Value & "," & Ctl(Of NumericUpDown)("numDocHeight").Value)
        Assert.True(Ctl(Of Button)("btnSave").Enabled And Ctl(Of Button)("btnReset").Enabled)
    End Sub

    <Fact>
    Public Sub WithTrimOffTheWholePngIsTaken()
        Ctl(Of CheckBox)("chkTrim").Checked = False
        Drop("block.png")
        Assert.Equal("0,0,40,30", Row(0, "X", "Y", "Width", "Height"))
    End Sub

    <Fact>
    Public Sub DroppedFolderGivesItsOwnPngAndPsdFiles()
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(Path.Combine(dir, "sub"))
        File.Copy(Path.Combine(dataDir, "block.png"), Path.Combine(dir, "block.png"))
        File.Copy(Path.Combine(dataDir, "notes.txt"), Path.Combine(dir, "notes.txt"))
        File.Copy(Path.Combine(dataDir, "ramp.png"), Path.Combine(dir, "sub", "ramp.png"))
        ' Only block.png is expected: notes.txt is skipped and the sub folder is not searched.
        Drop(dir)
        Assert.Equal(1, Grid.Rows.Count)
        Assert.Equal("block", Row(0, "File"))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub PsdLayersBecomeRowsTopmostFirstWithTheirGroup()
        Drop("rig.psd")
        Assert.Equal("64,48", Ctl(Of NumericUpDown)("numDocWidth").Value & "," & Ctl(Of NumericUpDown)("numDocHeight").Value)
        Dim cols() As String = {"Layer", "Level", "Type", "Blend", "Visible", "X", "Y", "Width", "Height"}
        ' Rows come topmost layer first; a group gives an opening row whose Level ends in ">" and
        ' a closing row named "</Layer group>" whose Level ends in "<", both with an empty
        ' rectangle.
        Assert.Equal("head,1,-,Screen,True,25,2,10,10", Row(0, cols))
        Assert.Equal("arm,2>,Group,Normal,True,0,0,0,0", Row(1, cols))
        Assert.Equal("upper,2,-,Multiply,True,39,15,8,12", Row(2, cols))
        Assert.Equal("lower,2,-,Normal,False,42,32,6,5", Row(3, cols))
        Assert.Equal("</Layer group>,1<,-,Normal,True,0,0,0,0", Row(4, cols))
        Assert.Equal("body,1,-,Normal,True,14,15,20,18", Row(5, cols))
        Assert.Equal(80.0F, CSng(Grid.Rows(0).Cells("Opacity").Value))
        ' With precision 1 both values are rounded to one decimal place before comparing.
        Assert.Equal(50.2F, CSng(Grid.Rows(2).Cells("Opacity").Value), 1)
        Assert.Equal("rig_head,rig", Row(0, "File", "Source"))
    End Sub

    <Fact>
    Public Sub PsdWithoutLayersGivesOneRowFromItsComposite()
        Drop("flat.psd")
        Assert.Equal(1, Grid.Rows.Count)
        Assert.Equal("flat,0,0,32,24", Row(0, "File", "X", "Y", "Width", "Height"))
    End Sub
    ''' <summary>The preview's pixel at x, y, as its Paint handler draws it.</summary>
    Private Function Preview(ByVal x As Integer, ByVal y As Integer) As Color
        Dim pic As PictureBox = Ctl(Of PictureBox)("picPics")
        ' The bitmap matches the picture box size and starts white, so any non-white pixel was
        ' drawn by the Paint handler; a point outside that size makes GetPixel throw.
        Using bmp As New Bitmap(pic.Width, pic.Height), g As Graphics = Graphics.FromImage(bmp)
            g.Clear(Color.White)
            Run("picPics_Paint", pic, New PaintEventArgs(g, pic.ClientRectangle))
            Return bmp.GetPixel(x, y)
        End Using
    End Function

    <Fact>
    Public Sub PreviewDrawsVisibleRowsAndTickingVisibleHidesOne()
        Drop("block.png")
        ' At 5,6 and 10 x 8 the block covers x 5 to 14 and y 6 to 13, so 7,8 is inside and 20,20
        ' outside.
        Assert.NotEqual(Color.White.ToArgb(), Preview(7, 8).ToArgb())
        Assert.Equal(Color.White.ToArgb(), Preview(20, 20).ToArgb())
        Grid.Rows(0).Cells("Visible").Value = False
        Assert.Equal(Color.White.ToArgb(), Preview(7, 8).ToArgb())
    End Sub

    <Fact>
    Public Sub OnlyVisibleAndAGroupsTypeCanBeEdited()
        Drop("rig.psd")
        ' Columns are given by index into Grid.Columns, hidden ones included, so reordering
        ' columns changes what each case checks; row 0 is the head layer and row 1 the arm group's
        ' opening row.
        Dim Editable = Function(col As Integer, r As Integer)
                           Dim e As New DataGridViewCellCancelEventArgs(col, r)
                           Run("dgvPics_CellBeginEdit", Grid, e)
                           Return Not e.Cancel
                       End Function
        Assert.True(Editable(1, 0))
        Assert.True(Editable(2, 1))
        Assert.False(Editable(2, 0))
        Assert.False(Editable(6, 1))
    End Sub

    <Fact>
    Public Sub SaveAndResetNeedANonzeroDocumentSize()
        Drop("rig.psd")
        Ctl(Of NumericUpDown)("numDocHeight").Value = 0
        ' Or evaluates all three, so any one still enabled or visible fails the test.
        Assert.False(Ctl(Of Button)("btnSave").Enabled Or Ctl(Of Button)("btnReset").Enabled Or Ctl(Of PictureBox)("picPics").Visible)
        Ctl(Of NumericUpDown)("numDocHeight").Value = 50
        Assert.True(Ctl(Of Button)("btnSave").Enabled)
        Assert.Equal(New Size(64, 50), Ctl(Of PictureBox)("picPics").Size)
    End Sub

    <Fact>
    Public Sub DraggingWithOffsetMovesTheSelectedRowsAndResetPutsThemBack()
        Drop("block.png", "ramp.png")
        Dim pic As PictureBox = Ctl(Of PictureBox)("picPics")
        SelectRows(0)
        ' Without chkSelected the same drag must leave the offsets at 0,0.
        Run("picPics_MouseDown", pic, New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
        Run("picPics_MouseMove", pic, New MouseEventArgs(MouseButtons.Left, 0, 13, 15, 0))
        Assert.Equal("0,0", Row(0, "Offset.X", "Offset.Y"))
        Ctl(Of CheckBox)("chkSelected").Checked = True
        Run("picPics_MouseDown", pic, New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0))
        Run("picPics_MouseMove", pic, New MouseEventArgs(MouseButtons.Left, 0, 13, 15, 0))
        Run("picPics_MouseMove", pic, New MouseEventArgs(MouseButtons.Left, 0, 14, 15, 0))
        ' Pressed at 10,10 and last moved to 14,15, the selected row's offset is 14 - 10, 15 - 10
        ' = 4,5; the unselected ramp stays at 0,0.
        Assert.Equal("4,5", Row(0, "Offset.X", "Offset.Y"))
        Assert.Equal("0,0", Row(1, "Offset.X", "Offset.Y"))
        ' The moved block is drawn at its new place, the unselected ramp faint.
        Assert.NotEqual(Color.White.ToArgb(), Preview(18, 18).ToArgb())
        Run("mmnuReset_Click", pic, EventArgs.Empty)
        Assert.Equal("0,0", Row(0, "Offset.X", "Offset.Y"))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheSelectedRowsGroupRowsToo()
        Drop("rig.psd")
        SelectRows(1, 4)
        ' Rows 1 and 4 are the arm group's opening and closing rows; the expected list keeps upper
        ' and lower, so only those two marker rows go.
        Run("mnuDelete_Click", Grid, EventArgs.Empty)
        Assert.Equal("head upper lower body", String.Join(" ", Grid.Rows.Cast(Of DataGridViewRow).Select(Function(r) r.Cells("Layer").Value)))
    End Sub
    ''' <summary>Runs act and clicks the button named text on the modal box that it shows; returns whether one showed.</summary>
    Private Function Answer(ByVal text As String, ByVal act As Action) As Boolean
        Dim shown As Boolean = False
        ' A Windows Forms timer ticks on this thread inside the modal loop that act blocks in,
        ' which lets the handler click a button before act returns; if no box shows, act returns
        ' and shown stays False.
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               ' ToList collects the buttons first, since clicking one closes its
                               ' form and changes OpenForms mid-loop; the timer is stopped before
                               ' the click so the box is answered once.
                               For Each b As Button In Application.OpenForms.Cast(Of Form).SelectMany(Function(frm) frm.Controls.OfType(Of Button)).Where(Function(c) c.Text = text).ToList()
                                   t.Stop()
                                   shown = True
                                   b.PerformClick()
                               Next
                           End Sub
        t.Start()
        act()
        t.Stop()
        Return shown
    End Function

    <Fact>
    Public Sub ResetAllClearsTheRowsAndTheSizeOnYes()
        Drop("block.png")
        Assert.True(Answer("Yes", Sub() Run("btnReset_Click", f, EventArgs.Empty)))
        Assert.Equal(0, Grid.Rows.Count)
        Assert.Equal(0D, Ctl(Of NumericUpDown)("numDocWidth").Value)
        Assert.False(Ctl(Of Button)("btnSave").Enabled)
    End Sub
    ''' <summary>Saves through SaveMoho into a new folder; returns the project's non-blank lines, trimmed, joined by "|".</summary>
    Private Function Save(ByVal dir As String, ByVal name As String) As String
        Directory.CreateDirectory(dir)
        ' Numbers are written with a point even where the culture uses a comma.
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' de-DE writes decimals with a comma, so a point in the output shows that saving ignores
        ' the thread culture; the culture is put back right after.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Run("SaveMoho", Path.Combine(dir, name))
        Threading.Thread.CurrentThread.CurrentCulture = culture
        ' Trimming, dropping blank lines and joining with "|" lets one string assertion match
        ' several lines in order, whatever their indentation.
        Return String.Join("|", File.ReadAllLines(Path.Combine(dir, name)).Select(Function(l) l.Trim()).Where(Function(l) l <> ""))
    End Function

    <Fact>
    Public Sub SaveWritesTheProjectAndOnePngPerImageRow()
        Drop("block.png", "ramp.png")
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim text As String = Save(dir, "scene.anme")
        Assert.StartsWith("application/x-vnd.lm_mohodoc|version 14|", text)
        Assert.Contains("dimensions 40 30|", text)
        Assert.Contains("|layer_type 4|{|name ""scene""|", text)
        ' The numbers fit the block's centre 10,10 measured from the 40 x 30 document's centre
        ' 20,15 in units of half its height, 15, with y upward: (10 - 20) / 15 = -0.6666667 and
        ' (15 - 10) / 15 = 0.3333333; shape is 10 / 15 by 8 / 15.
        Assert.Contains("name ""block""|blend_mode 0|translation|[|keys 1|0 1 0.1 0.5 -0.6666667 0.3333333 0|]|### layer effects|### image layer values|image ""scene/block.png""|avi_alpha false|shape 0.6666667 0.5333334|}", text)
        ' Images go into a folder named after the project file, each png keeping its row's trimmed
        ' size.
        Using png As New Bitmap(Path.Combine(dir, "scene", "block.png"))
            Assert.Equal(New Size(10, 8), png.Size)
        End Using
        Assert.True(File.Exists(Path.Combine(dir, "scene", "ramp.png")))
        ' A project file that can't be written is reported.
        Assert.True(Answer("OK", Sub() Run("SaveMoho", Path.Combine(dir, "missing", "scene.anme"))))
        Directory.Delete(dir, True)
    End Sub

    <Fact>
    Public Sub SavedPsdGroupTakesItsOpeningRowsType()
        Drop("rig.psd")
        Grid.Rows(1).Cells("Type").Value = "Switch"
        Dim dir As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        ' Setting the opening row's Type to Switch is expected to give the arm group layer_type 5;
        ' layers are written bottom first, so body leads and head comes last.
        Assert.Matches("name ""body"".*\|layer_type 5\|\{\|name ""arm""\|.*name ""lower""\|visible false\|.*" &
                       "name ""upper""\|blend_mode 1\|.*\|alpha\|\[\|keys 1\|0 1 0\.1 0\.5 0\.50\|.*\|\}\|\}\|layer_type 2\|\{\|name ""head""",
                       Save(dir, "rig.anme"))
        ' Four pngs for head, upper, lower and body; the two group rows make none.
        Assert.Equal(4, Directory.GetFiles(Path.Combine(dir, "rig")).Length)
        Directory.Delete(dir, True)
    End Sub
End Class
