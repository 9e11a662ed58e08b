<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMulti
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ListView1 = New System.Windows.Forms.ListView()
        Me.btnAddFiles = New System.Windows.Forms.Button()
        Me.btnConvertSinglePDF = New System.Windows.Forms.Button()
        Me.btnConvertMultiPDF = New System.Windows.Forms.Button()
        Me.btnConvertSingleXPS = New System.Windows.Forms.Button()
        Me.btnConvertMultiXPS = New System.Windows.Forms.Button()
        Me.GroupBox1 = New System.Windows.Forms.GroupBox()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.RadioButton3 = New System.Windows.Forms.RadioButton()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.Option1 = New System.Windows.Forms.RadioButton()
        Me.Option2 = New System.Windows.Forms.RadioButton()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Text2 = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.Text4 = New System.Windows.Forms.TextBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Text5 = New System.Windows.Forms.TextBox()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.Text6 = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Text7 = New System.Windows.Forms.TextBox()
        Me.Label8 = New System.Windows.Forms.Label()
        Me.Text8 = New System.Windows.Forms.TextBox()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.Option4 = New System.Windows.Forms.RadioButton()
        Me.Option5 = New System.Windows.Forms.RadioButton()
        Me.GroupBox5 = New System.Windows.Forms.GroupBox()
        Me.Check1 = New System.Windows.Forms.CheckBox()
        Me.Check2 = New System.Windows.Forms.CheckBox()
        Me.chkMaxDPI = New System.Windows.Forms.CheckBox()
        Me.txtMaxDPI = New System.Windows.Forms.TextBox()
        Me.Label9 = New System.Windows.Forms.Label()
        Me.txtQualityPct = New System.Windows.Forms.TextBox()
        Me.chkCMYK = New System.Windows.Forms.CheckBox()
        Me.cbxUseEXIForient = New System.Windows.Forms.CheckBox()
        Me.GroupBox6 = New System.Windows.Forms.GroupBox()
        Me.rdoUseImageFolder = New System.Windows.Forms.RadioButton()
        Me.rdoWriteFilesTo = New System.Windows.Forms.RadioButton()
        Me.Text1 = New System.Windows.Forms.TextBox()
        Me.btnOutputFolder = New System.Windows.Forms.Button()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Text3 = New System.Windows.Forms.TextBox()
        Me.cbxIncludeExtension = New System.Windows.Forms.CheckBox()
        Me.ColumnHeader1 = New System.Windows.Forms.ColumnHeader()
        Me.GroupBox1.SuspendLayout()
        Me.GroupBox2.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        Me.GroupBox4.SuspendLayout()
        Me.GroupBox5.SuspendLayout()
        Me.GroupBox6.SuspendLayout()
        Me.SuspendLayout()
        '
        'ListView1
        '
        Me.ListView1.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.ColumnHeader1})
        Me.ListView1.Location = New System.Drawing.Point(12, 12)
        Me.ListView1.Size = New System.Drawing.Size(440, 260)
        Me.ListView1.View = System.Windows.Forms.View.Details
        Me.ListView1.AllowDrop = True
        Me.ListView1.FullRowSelect = True
        Me.ListView1.Name = "ListView1"
        Me.ListView1.UseCompatibleStateImageBehavior = False
        '
        'ColumnHeader1
        '
        Me.ColumnHeader1.Text = "File name"
        Me.ColumnHeader1.Width = 430
        '
        'btnAddFiles
        '
        Me.btnAddFiles.Location = New System.Drawing.Point(464, 12)
        Me.btnAddFiles.Size = New System.Drawing.Size(150, 26)
        Me.btnAddFiles.Text = "Add files..."
        Me.btnAddFiles.Name = "btnAddFiles"
        '
        'btnConvertSinglePDF
        '
        Me.btnConvertSinglePDF.Location = New System.Drawing.Point(464, 150)
        Me.btnConvertSinglePDF.Size = New System.Drawing.Size(150, 26)
        Me.btnConvertSinglePDF.Text = "Convert to one PDF"
        Me.btnConvertSinglePDF.Name = "btnConvertSinglePDF"
        '
        'btnConvertMultiPDF
        '
        Me.btnConvertMultiPDF.Location = New System.Drawing.Point(464, 180)
        Me.btnConvertMultiPDF.Size = New System.Drawing.Size(150, 26)
        Me.btnConvertMultiPDF.Text = "One PDF per page"
        Me.btnConvertMultiPDF.Name = "btnConvertMultiPDF"
        '
        'btnConvertSingleXPS
        '
        Me.btnConvertSingleXPS.Location = New System.Drawing.Point(464, 216)
        Me.btnConvertSingleXPS.Size = New System.Drawing.Size(150, 26)
        Me.btnConvertSingleXPS.Text = "Convert to one XPS"
        Me.btnConvertSingleXPS.Name = "btnConvertSingleXPS"
        '
        'btnConvertMultiXPS
        '
        Me.btnConvertMultiXPS.Location = New System.Drawing.Point(464, 246)
        Me.btnConvertMultiXPS.Size = New System.Drawing.Size(150, 26)
        Me.btnConvertMultiXPS.Text = "One XPS per page"
        Me.btnConvertMultiXPS.Name = "btnConvertMultiXPS"
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.RadioButton1)
        Me.GroupBox1.Controls.Add(Me.RadioButton2)
        Me.GroupBox1.Controls.Add(Me.RadioButton3)
        Me.GroupBox1.Location = New System.Drawing.Point(12, 282)
        Me.GroupBox1.Size = New System.Drawing.Size(130, 96)
        Me.GroupBox1.Text = "Units"
        Me.GroupBox1.Name = "GroupBox1"
        '
        'RadioButton1
        '
        Me.RadioButton1.Location = New System.Drawing.Point(10, 20)
        Me.RadioButton1.Size = New System.Drawing.Size(110, 20)
        Me.RadioButton1.Text = "Inches"
        Me.RadioButton1.Checked = True
        Me.RadioButton1.Name = "RadioButton1"
        '
        'RadioButton2
        '
        Me.RadioButton2.Location = New System.Drawing.Point(10, 44)
        Me.RadioButton2.Size = New System.Drawing.Size(110, 20)
        Me.RadioButton2.Text = "Centimetres"
        Me.RadioButton2.Name = "RadioButton2"
        '
        'RadioButton3
        '
        Me.RadioButton3.Location = New System.Drawing.Point(10, 68)
        Me.RadioButton3.Size = New System.Drawing.Size(110, 20)
        Me.RadioButton3.Text = "Millimetres"
        Me.RadioButton3.Name = "RadioButton3"
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.Option1)
        Me.GroupBox2.Controls.Add(Me.Option2)
        Me.GroupBox2.Controls.Add(Me.Label2)
        Me.GroupBox2.Controls.Add(Me.Text2)
        Me.GroupBox2.Controls.Add(Me.Label4)
        Me.GroupBox2.Controls.Add(Me.Text4)
        Me.GroupBox2.Location = New System.Drawing.Point(150, 282)
        Me.GroupBox2.Size = New System.Drawing.Size(200, 96)
        Me.GroupBox2.Text = "Page size"
        Me.GroupBox2.Name = "GroupBox2"
        '
        'Option1
        '
        Me.Option1.Location = New System.Drawing.Point(10, 20)
        Me.Option1.Size = New System.Drawing.Size(180, 20)
        Me.Option1.Text = "Size the page to the image"
        Me.Option1.Checked = True
        Me.Option1.Name = "Option1"
        '
        'Option2
        '
        Me.Option2.Location = New System.Drawing.Point(10, 44)
        Me.Option2.Size = New System.Drawing.Size(180, 20)
        Me.Option2.Text = "Fixed page size"
        Me.Option2.Name = "Option2"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(10, 70)
        Me.Label2.Size = New System.Drawing.Size(40, 20)
        Me.Label2.Text = "Width"
        Me.Label2.Name = "Label2"
        '
        'Text2
        '
        Me.Text2.Location = New System.Drawing.Point(50, 68)
        Me.Text2.Size = New System.Drawing.Size(45, 20)
        Me.Text2.Text = "8.5"
        Me.Text2.Name = "Text2"
        '
        'Label4
        '
        Me.Label4.Location = New System.Drawing.Point(100, 70)
        Me.Label4.Size = New System.Drawing.Size(45, 20)
        Me.Label4.Text = "Height"
        Me.Label4.Name = "Label4"
        '
        'Text4
        '
        Me.Text4.Location = New System.Drawing.Point(145, 68)
        Me.Text4.Size = New System.Drawing.Size(45, 20)
        Me.Text4.Text = "11"
        Me.Text4.Name = "Text4"
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.Label5)
        Me.GroupBox3.Controls.Add(Me.Text5)
        Me.GroupBox3.Controls.Add(Me.Label6)
        Me.GroupBox3.Controls.Add(Me.Text6)
        Me.GroupBox3.Controls.Add(Me.Label7)
        Me.GroupBox3.Controls.Add(Me.Text7)
        Me.GroupBox3.Controls.Add(Me.Label8)
        Me.GroupBox3.Controls.Add(Me.Text8)
        Me.GroupBox3.Location = New System.Drawing.Point(358, 282)
        Me.GroupBox3.Size = New System.Drawing.Size(256, 96)
        Me.GroupBox3.Text = "Margins"
        Me.GroupBox3.Name = "GroupBox3"
        '
        'Label5
        '
        Me.Label5.Location = New System.Drawing.Point(10, 24)
        Me.Label5.Size = New System.Drawing.Size(50, 20)
        Me.Label5.Text = "Top"
        Me.Label5.Name = "Label5"
        '
        'Text5
        '
        Me.Text5.Location = New System.Drawing.Point(60, 22)
        Me.Text5.Size = New System.Drawing.Size(55, 20)
        Me.Text5.Text = "0"
        Me.Text5.Name = "Text5"
        '
        'Label6
        '
        Me.Label6.Location = New System.Drawing.Point(130, 24)
        Me.Label6.Size = New System.Drawing.Size(55, 20)
        Me.Label6.Text = "Bottom"
        Me.Label6.Name = "Label6"
        '
        'Text6
        '
        Me.Text6.Location = New System.Drawing.Point(190, 22)
        Me.Text6.Size = New System.Drawing.Size(55, 20)
        Me.Text6.Text = "0"
        Me.Text6.Name = "Text6"
        '
        'Label7
        '
        Me.Label7.Location = New System.Drawing.Point(10, 56)
        Me.Label7.Size = New System.Drawing.Size(50, 20)
        Me.Label7.Text = "Left"
        Me.Label7.Name = "Label7"
        '
        'Text7
        '
        Me.Text7.Location = New System.Drawing.Point(60, 54)
        Me.Text7.Size = New System.Drawing.Size(55, 20)
        Me.Text7.Text = "0"
        Me.Text7.Name = "Text7"
        '
        'Label8
        '
        Me.Label8.Location = New System.Drawing.Point(130, 56)
        Me.Label8.Size = New System.Drawing.Size(55, 20)
        Me.Label8.Text = "Right"
        Me.Label8.Name = "Label8"
        '
        'Text8
        '
        Me.Text8.Location = New System.Drawing.Point(190, 54)
        Me.Text8.Size = New System.Drawing.Size(55, 20)
        Me.Text8.Text = "0"
        Me.Text8.Name = "Text8"
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.Option4)
        Me.GroupBox4.Controls.Add(Me.Option5)
        Me.GroupBox4.Location = New System.Drawing.Point(12, 384)
        Me.GroupBox4.Size = New System.Drawing.Size(130, 72)
        Me.GroupBox4.Text = "Placement"
        Me.GroupBox4.Name = "GroupBox4"
        '
        'Option4
        '
        Me.Option4.Location = New System.Drawing.Point(10, 20)
        Me.Option4.Size = New System.Drawing.Size(110, 20)
        Me.Option4.Text = "Top left"
        Me.Option4.Name = "Option4"
        '
        'Option5
        '
        Me.Option5.Location = New System.Drawing.Point(10, 44)
        Me.Option5.Size = New System.Drawing.Size(110, 20)
        Me.Option5.Text = "Centred"
        Me.Option5.Checked = True
        Me.Option5.Name = "Option5"
        '
        'GroupBox5
        '
        Me.GroupBox5.Controls.Add(Me.Check1)
        Me.GroupBox5.Controls.Add(Me.Check2)
        Me.GroupBox5.Controls.Add(Me.chkMaxDPI)
        Me.GroupBox5.Controls.Add(Me.txtMaxDPI)
        Me.GroupBox5.Controls.Add(Me.Label9)
        Me.GroupBox5.Controls.Add(Me.txtQualityPct)
        Me.GroupBox5.Controls.Add(Me.chkCMYK)
        Me.GroupBox5.Controls.Add(Me.cbxUseEXIForient)
        Me.GroupBox5.Location = New System.Drawing.Point(150, 384)
        Me.GroupBox5.Size = New System.Drawing.Size(464, 72)
        Me.GroupBox5.Text = "Image"
        Me.GroupBox5.Name = "GroupBox5"
        '
        'Check1
        '
        Me.Check1.Location = New System.Drawing.Point(10, 20)
        Me.Check1.Size = New System.Drawing.Size(100, 20)
        Me.Check1.Text = "Shrink to fit"
        Me.Check1.Name = "Check1"
        '
        'Check2
        '
        Me.Check2.Location = New System.Drawing.Point(10, 44)
        Me.Check2.Size = New System.Drawing.Size(100, 20)
        Me.Check2.Text = "Stretch to fit"
        Me.Check2.Name = "Check2"
        '
        'chkMaxDPI
        '
        Me.chkMaxDPI.Location = New System.Drawing.Point(120, 20)
        Me.chkMaxDPI.Size = New System.Drawing.Size(110, 20)
        Me.chkMaxDPI.Text = "Limit DPI to"
        Me.chkMaxDPI.Name = "chkMaxDPI"
        '
        'txtMaxDPI
        '
        Me.txtMaxDPI.Location = New System.Drawing.Point(232, 18)
        Me.txtMaxDPI.Size = New System.Drawing.Size(45, 20)
        Me.txtMaxDPI.Text = "300"
        Me.txtMaxDPI.Name = "txtMaxDPI"
        '
        'Label9
        '
        Me.Label9.Location = New System.Drawing.Point(120, 46)
        Me.Label9.Size = New System.Drawing.Size(110, 20)
        Me.Label9.Text = "JPEG quality %"
        Me.Label9.Name = "Label9"
        '
        'txtQualityPct
        '
        Me.txtQualityPct.Location = New System.Drawing.Point(232, 44)
        Me.txtQualityPct.Size = New System.Drawing.Size(45, 20)
        Me.txtQualityPct.Text = "100"
        Me.txtQualityPct.Name = "txtQualityPct"
        '
        'chkCMYK
        '
        Me.chkCMYK.Location = New System.Drawing.Point(290, 20)
        Me.chkCMYK.Size = New System.Drawing.Size(160, 20)
        Me.chkCMYK.Text = "CMYK colour"
        Me.chkCMYK.Name = "chkCMYK"
        '
        'cbxUseEXIForient
        '
        Me.cbxUseEXIForient.Location = New System.Drawing.Point(290, 44)
        Me.cbxUseEXIForient.Size = New System.Drawing.Size(160, 20)
        Me.cbxUseEXIForient.Text = "Use EXIF orientation"
        Me.cbxUseEXIForient.Name = "cbxUseEXIForient"
        '
        'GroupBox6
        '
        Me.GroupBox6.Controls.Add(Me.rdoUseImageFolder)
        Me.GroupBox6.Controls.Add(Me.rdoWriteFilesTo)
        Me.GroupBox6.Controls.Add(Me.Text1)
        Me.GroupBox6.Controls.Add(Me.btnOutputFolder)
        Me.GroupBox6.Controls.Add(Me.Label3)
        Me.GroupBox6.Controls.Add(Me.Text3)
        Me.GroupBox6.Controls.Add(Me.cbxIncludeExtension)
        Me.GroupBox6.Location = New System.Drawing.Point(12, 462)
        Me.GroupBox6.Size = New System.Drawing.Size(602, 100)
        Me.GroupBox6.Text = "Output"
        Me.GroupBox6.Name = "GroupBox6"
        '
        'rdoUseImageFolder
        '
        Me.rdoUseImageFolder.Location = New System.Drawing.Point(10, 20)
        Me.rdoUseImageFolder.Size = New System.Drawing.Size(220, 20)
        Me.rdoUseImageFolder.Text = "Next to the images"
        Me.rdoUseImageFolder.Checked = True
        Me.rdoUseImageFolder.Name = "rdoUseImageFolder"
        '
        'rdoWriteFilesTo
        '
        Me.rdoWriteFilesTo.Location = New System.Drawing.Point(10, 44)
        Me.rdoWriteFilesTo.Size = New System.Drawing.Size(110, 20)
        Me.rdoWriteFilesTo.Text = "Write files to:"
        Me.rdoWriteFilesTo.Name = "rdoWriteFilesTo"
        '
        'Text1
        '
        Me.Text1.Location = New System.Drawing.Point(120, 44)
        Me.Text1.Size = New System.Drawing.Size(400, 20)
        Me.Text1.Text = ""
        Me.Text1.Name = "Text1"
        '
        'btnOutputFolder
        '
        Me.btnOutputFolder.Location = New System.Drawing.Point(526, 42)
        Me.btnOutputFolder.Size = New System.Drawing.Size(66, 24)
        Me.btnOutputFolder.Text = "Folder..."
        Me.btnOutputFolder.Name = "btnOutputFolder"
        '
        'Label3
        '
        Me.Label3.Location = New System.Drawing.Point(10, 72)
        Me.Label3.Size = New System.Drawing.Size(110, 20)
        Me.Label3.Text = "PDF/XPS file name"
        Me.Label3.Name = "Label3"
        '
        'Text3
        '
        Me.Text3.Location = New System.Drawing.Point(120, 70)
        Me.Text3.Size = New System.Drawing.Size(200, 20)
        Me.Text3.Text = "output"
        Me.Text3.Name = "Text3"
        '
        'cbxIncludeExtension
        '
        Me.cbxIncludeExtension.Location = New System.Drawing.Point(330, 70)
        Me.cbxIncludeExtension.Size = New System.Drawing.Size(262, 20)
        Me.cbxIncludeExtension.Text = "Keep the image's extension in per-page names"
        Me.cbxIncludeExtension.Name = "cbxIncludeExtension"
        '
        'frmMulti
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(626, 574)
        Me.Controls.Add(Me.ListView1)
        Me.Controls.Add(Me.btnAddFiles)
        Me.Controls.Add(Me.btnConvertSinglePDF)
        Me.Controls.Add(Me.btnConvertMultiPDF)
        Me.Controls.Add(Me.btnConvertSingleXPS)
        Me.Controls.Add(Me.btnConvertMultiXPS)
        Me.Controls.Add(Me.GroupBox1)
        Me.Controls.Add(Me.GroupBox2)
        Me.Controls.Add(Me.GroupBox3)
        Me.Controls.Add(Me.GroupBox4)
        Me.Controls.Add(Me.GroupBox5)
        Me.Controls.Add(Me.GroupBox6)
        Me.Name = "frmMulti"
        Me.Text = "IxleNix - images to PDF or XPS"
        Me.GroupBox1.ResumeLayout(False)
        Me.GroupBox1.PerformLayout()
        Me.GroupBox2.ResumeLayout(False)
        Me.GroupBox2.PerformLayout()
        Me.GroupBox3.ResumeLayout(False)
        Me.GroupBox3.PerformLayout()
        Me.GroupBox4.ResumeLayout(False)
        Me.GroupBox4.PerformLayout()
        Me.GroupBox5.ResumeLayout(False)
        Me.GroupBox5.PerformLayout()
        Me.GroupBox6.ResumeLayout(False)
        Me.GroupBox6.PerformLayout()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ListView1 As System.Windows.Forms.ListView
    Friend WithEvents btnAddFiles As System.Windows.Forms.Button
    Friend WithEvents btnConvertSinglePDF As System.Windows.Forms.Button
    Friend WithEvents btnConvertMultiPDF As System.Windows.Forms.Button
    Friend WithEvents btnConvertSingleXPS As System.Windows.Forms.Button
    Friend WithEvents btnConvertMultiXPS As System.Windows.Forms.Button
    Friend GroupBox1 As System.Windows.Forms.GroupBox
    Friend RadioButton1 As System.Windows.Forms.RadioButton
    Friend RadioButton2 As System.Windows.Forms.RadioButton
    Friend RadioButton3 As System.Windows.Forms.RadioButton
    Friend GroupBox2 As System.Windows.Forms.GroupBox
    Friend Option1 As System.Windows.Forms.RadioButton
    Friend Option2 As System.Windows.Forms.RadioButton
    Friend Label2 As System.Windows.Forms.Label
    Friend Text2 As System.Windows.Forms.TextBox
    Friend Label4 As System.Windows.Forms.Label
    Friend Text4 As System.Windows.Forms.TextBox
    Friend GroupBox3 As System.Windows.Forms.GroupBox
    Friend Label5 As System.Windows.Forms.Label
    Friend Text5 As System.Windows.Forms.TextBox
    Friend Label6 As System.Windows.Forms.Label
    Friend Text6 As System.Windows.Forms.TextBox
    Friend Label7 As System.Windows.Forms.Label
    Friend Text7 As System.Windows.Forms.TextBox
    Friend Label8 As System.Windows.Forms.Label
    Friend Text8 As System.Windows.Forms.TextBox
    Friend GroupBox4 As System.Windows.Forms.GroupBox
    Friend Option4 As System.Windows.Forms.RadioButton
    Friend Option5 As System.Windows.Forms.RadioButton
    Friend GroupBox5 As System.Windows.Forms.GroupBox
    Friend Check1 As System.Windows.Forms.CheckBox
    Friend Check2 As System.Windows.Forms.CheckBox
    Friend chkMaxDPI As System.Windows.Forms.CheckBox
    Friend txtMaxDPI As System.Windows.Forms.TextBox
    Friend Label9 As System.Windows.Forms.Label
    Friend txtQualityPct As System.Windows.Forms.TextBox
    Friend chkCMYK As System.Windows.Forms.CheckBox
    Friend cbxUseEXIForient As System.Windows.Forms.CheckBox
    Friend GroupBox6 As System.Windows.Forms.GroupBox
    Friend rdoUseImageFolder As System.Windows.Forms.RadioButton
    Friend rdoWriteFilesTo As System.Windows.Forms.RadioButton
    Friend Text1 As System.Windows.Forms.TextBox
    Friend WithEvents btnOutputFolder As System.Windows.Forms.Button
    Friend Label3 As System.Windows.Forms.Label
    Friend Text3 As System.Windows.Forms.TextBox
    Friend cbxIncludeExtension As System.Windows.Forms.CheckBox
    Friend ColumnHeader1 As System.Windows.Forms.ColumnHeader
End Class
