' Shows a capture image held in a private field and lets the user save it as a BMP file or print
' it. The caller supplies the image through TheImage, and both the save and print paths read that
' field, doing nothing when it is Nothing. Printing builds a fresh landscape PrintDocument on each
' click and attaches printDoc_PrintPage only for that job. That handler shrinks the image to fit
' the page before drawing it. On load, the window and menu captions are translated through
' modMain.myLanguageResources.GetPhrase.
Option Strict On
Option Explicit On 

Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO
Imports System
Imports System.Xml.Serialization
Imports System.Drawing.Drawing2D
Imports DevComponents.DotNetBar
Imports DevComponents.DotNetBar.Metro

Public Class FrmLogViewerViolationImageForm
    Inherits DevComponents.DotNetBar.Office2007Form

    ''' <summary>
    ''' Source image for saving and printing; Nothing turns both actions into no-ops.
    ''' </summary>
    Private _img As Image = Nothing


    Public Property TheImage() As Image
        Get

            Return _img
        End Get
        Set(ByVal value As Image)
            _img = value
        End Set
    End Property

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Draws a single page, since HasMorePages is left at its default False. The image is placed at
    ''' offset 40,40, and it is resampled to a smaller size only when its width or height exceeds
    ''' the page bounds less 40.
    ''' </summary>
    Private Sub printDoc_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs)

        Dim p As New Point(40, 40)

        If Not _img Is Nothing Then
            Dim t As Integer = _img.Width
            Dim t1 As Integer = _img.Height

            ' For example, a page 1100 wide and an image of 2000 by 1000 give dif = 1020 / 2000 =
            ' 0.51. That yields t = 2000 * 0.51 - 80 = 940 and t1 = 1000 * 0.51 - 80 = 430.
            If (_img.Width > e.PageBounds.Width - 40) Then
                Dim dif As Double = CType(e.PageBounds.Width - 80, Double) / CType(_img.Width, Double)
                t = CType(CType(_img.Width, Double) * dif - 80.0, Integer)
                t1 = CType(CType(_img.Height, Double) * dif - 80.0, Integer)
            End If

            ' If the height still overflows, it is scaled again against page height - 80, with the
            ' width recomputed from the current width.
            If (t1 > e.PageBounds.Height - 40) Then
                Dim dif As Double = CType(e.PageBounds.Height - 80, Double) / CType(t1, Double)
                t = CType(CType(t, Double) * dif - 80.0, Integer)
                t1 = CType(CType(t1, Double) * dif - 80.0, Integer)
            End If


            ' The image is resampled into this intermediate bitmap with high-quality
            ' interpolation, and the printer receives this copy at its final size.
            Dim newImage As New Bitmap(t, t1)
            Using graph As Graphics = Graphics.FromImage(newImage)
                graph.InterpolationMode = InterpolationMode.HighQualityBicubic
                graph.SmoothingMode = SmoothingMode.HighQuality
                graph.PixelOffsetMode = PixelOffsetMode.HighQuality
                graph.CompositingQuality = CompositingQuality.HighQuality
                graph.DrawImage(_img, 0, 0, t, t1)

            End Using

            e.Graphics.DrawImage(TryCast(newImage, Image), p)
            ' A new bitmap is made on every page render, so it is released here once drawn.
            newImage.Dispose()
        End If


    End Sub

    ''' <summary>
    ''' Cancelling the dialog or getting an empty file name leaves without writing. Errors during
    ''' the save are shown in a message box, and any other error is caught by the outer Try and
    ''' ignored.
    ''' </summary>
    Private Sub ButtonItem2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonItem2.Click

        Try
            If Not _img Is Nothing Then

                '' open file save dialog    
                SaveFileDialog1.Filter = "BMP Files (*.bmp)|*.bmp"
                If (SaveFileDialog1.ShowDialog() <> Windows.Forms.DialogResult.OK) Then
                    Exit Sub
                End If

                Dim filename As String = SaveFileDialog1.FileName

                If Not filename.Length > 0 Then
                    Exit Sub
                End If

                '' save image
                Try
                    ' The save writes a redrawn copy at the original size, not _img itself.
                    Using newImage As New Bitmap(_img.Width, _img.Height)
                    Using graphics__1 = Drawing.Graphics.FromImage(newImage)
                        graphics__1.InterpolationMode = InterpolationMode.HighQualityBicubic
                        graphics__1.SmoothingMode = SmoothingMode.HighQuality
                        graphics__1.PixelOffsetMode = PixelOffsetMode.HighQuality
                        graphics__1.CompositingQuality = CompositingQuality.HighQuality
                        graphics__1.DrawImage(_img, 0, 0, _img.Width, _img.Height)
                    End Using
                    newImage.Save(filename, Imaging.ImageFormat.Bmp)
                    End Using
                Catch ex As Exception
                    MessageBoxEx.Show(Me, "Error: " & ex.ToString(), "Taltetra - " & modMain.myLanguageResources.GetPhrase("Save As", Nothing), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
                End Try

            End If

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' The PrintPage handler is wired before the dialog, and the document is disposed at the end of
    ''' this method.
    ''' </summary>
    Private Sub ButtonItem3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonItem3.Click


        Dim pd As New Printing.PrintDocument

        Try


            pd.DefaultPageSettings.Landscape = True


            AddHandler pd.PrintPage, AddressOf printDoc_PrintPage

            Try


                Using objPDMain As New PrintDialog
                objPDMain.Document = pd

                Dim doPrint As Boolean

                ' Only OK starts the job; pd.Print then raises PrintPage, which runs
                ' printDoc_PrintPage.
                doPrint = (objPDMain.ShowDialog() = Windows.Forms.DialogResult.OK)

                If (doPrint = True) Then
                    pd.Print()
                End If
                End Using

            Catch ex As Exception
                MessageBoxEx.Show(Me, "Error: " & ex.ToString(), "Taltetra - " & modMain.myLanguageResources.GetPhrase("Print Logs", Nothing), System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            End Try
        Catch ex As Exception

        End Try

        ' This runs after both Try blocks, so the handler is detached even when printing throws.
        RemoveHandler pd.PrintPage, AddressOf printDoc_PrintPage
        pd.Dispose()

    End Sub

    Private Sub PictureBox_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PictureBox.Click

    End Sub

    ''' <summary>
    ''' Captions are looked up by their English phrase; ButtonItem1 holds the File menu heading over
    ''' Save As and Print.
    ''' </summary>
    Private Sub FrmLogViewerViolationImageForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load


        Me.Text = "Taltetra - " & modMain.myLanguageResources.GetPhrase("View Capture", Nothing)
        ButtonItem1.Text = modMain.myLanguageResources.GetPhrase("File", Nothing)
        ButtonItem2.Text = modMain.myLanguageResources.GetPhrase("Save As", Nothing)
        ButtonItem3.Text = modMain.myLanguageResources.GetPhrase("Print", Nothing)


    End Sub

    Private Sub FrmLogViewerViolationImageForm_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

    End Sub
End Class
