Imports System
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports RBSysLibNet82.RBSysLib
Imports System.Resources
Imports QuadaVio.QuadaVio
Public Class PrintForm
    Private rm As Resources.ResourceManager
    Private cLog As New ClientLog   'variable to call classLog

    Private clsobj As clsEscrow

    ''' <summary>
    ''' The GDI raster operation that copies the source rectangle unchanged onto the destination.
    ''' </summary>
    Private Const SRCCOPY As Integer = &HCC0020

    Public strLangPath As String


    <DllImport("gdi32.dll", EntryPoint:="BitBlt", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Private Shared Function BitBlt(ByVal hdcDest As IntPtr, _
        ByVal nXDest As Integer, _
        ByVal nYDest As Integer, _
        ByVal nWidth As Integer, _
        ByVal nHeight As Integer, _
        ByVal hdcSrc As IntPtr, _
        ByVal nXSrc As Integer, _
        ByVal nYSrc As Integer, _
        ByVal dwRop As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Hides each value label whose clsEscrow source field is null or empty. The caption and colon
    ''' labels beside it stay visible.
    ''' </summary>
    Private Sub PrintForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strFuncName As String = "QuadaVio.frmBackup_Load"
        Try
            'v3.3.32.3 solved XP Print Form had empty username and password
            'This also fixes the password that got lost in POP3
            'allows controls to resize accordingly

            ' validate the form's fields
            If (String.IsNullOrEmpty(clsEscrow.pfrmsFirstName) = True) Then
                Me.lblFirstName.Visible = False
            End If
            If (String.IsNullOrEmpty(clsEscrow.pfrmsLastName) = True) Then
                Me.lblLastName.Visible = False
            End If
            If (String.IsNullOrEmpty(clsEscrow.pfrmsCompany) = True) Then
                Me.lblCompanyName.Visible = False
            End If
            If (String.IsNullOrEmpty(clsEscrow.pfrmsAddress) = True) Then
                Me.lblAddress.Visible = False
            End If
            If (String.IsNullOrEmpty(clsEscrow.pfrmsCity) = True) Then
                Me.lblCity.Visible = False
            End If
            If (String.IsNullOrEmpty(clsEscrow.pfrmsState) = True) Then
                Me.lblState.Visible = False
            End If
            If (String.IsNullOrEmpty(clsEscrow.pfrmsZipCode) = True) Then
                Me.lblZipCode.Visible = False
            End If
            If (String.IsNullOrEmpty(clsEscrow.pfrmsCountry) = True) Then
                Me.lblCountry.Visible = False
            End If
            If (String.IsNullOrEmpty(clsEscrow.pfrmsTelephone) = True) Then
                Me.lblTelephone.Visible = False
            End If
            If (String.IsNullOrEmpty(clsEscrow.pfrmsFax) = True) Then
                ' Only the fax row hides its caption and colon as well; for the other fields only
                ' the value label is hidden. The three fax controls are docked to the top before
                ' being hidden, so keep those steps together.
                Me.lblFax1.Dock = DockStyle.Top
                Me.lblFax.Dock = DockStyle.Top
                Me.Label11.Dock = DockStyle.Top
                Me.lblFax1.Visible = False
                Me.lblFax.Visible = False
                Me.Label11.Visible = False
            End If
            If (String.IsNullOrEmpty(clsEscrow.pfrmsEmail) = True) Then
                Me.lblEmail.Visible = False
            End If

            'v3.1.19.0 gathers UI language
            clsProperty.LanguagePath = Application.StartupPath & "\Culture\" & clsProperty.Language & "\" & clsProperty.Language & ".ini"
            strLangPath = clsProperty.LanguagePath
            rm = New Resources.ResourceManager("QuadaVio.resource", System.Reflection.Assembly.GetExecutingAssembly())

            ' The designer gives lblCompany no text, so the product name is used unless a caller
            ' set the label before Load.
            If lblCompany.Text = "" Then
                lblCompany.Text = clsProperty.ProductName
            End If

            ' ChangeCulture reads strLangPath, so the path must be assigned first.
            ChangeCulture()
            ' load the image into the label; this is the company logo that will be displayed on the printed page
            Dim frmIcon As Icon = New Icon(Application.StartupPath & "\rbicon.ico")
            Me.picIcon.Image = frmIcon.ToBitmap
            frmIcon.Dispose()
            lblDateTime.Text = lblDateTime.Text

            lblToday.Text = FormatDateTime(Now, DateFormat.LongDate) & " " & FormatDateTime(Now, DateFormat.ShortTime)

        Catch ex As Exception
            ' Any exception ends the remaining load steps. For example, a missing rbicon.ico makes
            ' New Icon throw, which leaves lblToday empty.
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "Print Form Load " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' PrintPage reads m_PrintBitmap, so it has to be captured before Print is called.
    ''' </summary>
    Private WithEvents m_PrintDocument As PrintDocument
    Private m_PrintBitmap As Bitmap
    Private Sub btnPrint_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnPrint.Click
        ' Create a Bitmap and draw the form into it.
        MenuStrip1.Visible = False
        ToolStripMenuItem1.Visible = False
        btnPrint.Visible = False
        btnClose.Visible = False
        ' The menu and buttons are hidden before the capture so they are left out of the printed
        ' image.
        Me.Refresh()
        m_PrintBitmap = GetFormImage()

        ' Create the PrintDocument to print the Bitmap.
        m_PrintDocument = New PrintDocument()
        PrintDialog1.Document = m_PrintDocument

        ' Display the PrintDialog.
        If (PrintDialog1.ShowDialog() = DialogResult.OK) Then
            ' Print the bitmap.
            m_PrintDocument.Print()
            'v3.3.32.3 De allocates the extensive memory consumed by this form
            Me.Close()
        Else
            MenuStrip1.Visible = True
            ToolStripMenuItem1.Visible = True
            btnPrint.Visible = True
            btnClose.Visible = True
        End If

    End Sub

    ''' <summary>
    ''' The bitmap matches ClientSize, 634 x 732 as laid out by the designer, so the print is the
    ''' full client area at screen resolution.
    ''' </summary>
    Private Function GetFormImage() As Bitmap
        ' Get the form's "Graphics" object.
        Dim form_graphics As Graphics = Me.CreateGraphics()

        ' Create a Bitmap.
        Dim form_bitmap As New Bitmap(Me.ClientSize.Width, Me.ClientSize.Height, form_graphics)

        ' Make a Graphics object for the Bitmap.
        Dim bitmap_graphics As Graphics = Graphics.FromImage(form_bitmap)

        ' Get device contexts.
        Dim bitmap_dc As IntPtr = bitmap_graphics.GetHdc
        ' BitBlt copies the pixels currently shown in the form's client area through its device
        ' context, not a fresh paint of the controls. Both handles must be released before either
        ' Graphics object is used again.
        Dim form_dc As IntPtr = form_graphics.GetHdc

        ' Drawing the image
        BitBlt(bitmap_dc, 0, 0, Me.ClientSize.Width, Me.ClientSize.Height, form_dc, 0, 0, SRCCOPY)

        ' Release the form's device context.
        form_graphics.ReleaseHdc(form_dc)

        ' Release the Bitmap's device context.
        bitmap_graphics.ReleaseHdc(bitmap_dc)

        bitmap_graphics.Dispose()
        form_graphics.Dispose()

        Return form_bitmap
    End Function

    Private Sub m_PrintDocument_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles m_PrintDocument.PrintPage
        ' Center the bitmap on the page.
        Dim x As Integer = e.MarginBounds.X + (e.MarginBounds.Width - m_PrintBitmap.Width) \ 2
        Dim y As Integer = e.MarginBounds.Y + (e.MarginBounds.Height - m_PrintBitmap.Height) \ 2

        e.Graphics.DrawImage(m_PrintBitmap, x, y)

        ' Do not print more than one page.
        e.HasMorePages = False
    End Sub

    Private Sub btnClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnClose.Click
        Me.Close()
    End Sub

    Private Sub ChangeCulture()
        Try
            'v2.5.13.1 Added to execute this function everytime a UI is being loaded for the first time
            lblEncMethod.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblEncMethod", "Encryption Method")
            lblEncKey.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblEncKey", "Encryption Key (ASCII)")
            lblInHex.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblInHex", "In HEXadecimal Notation")
            lblEncKeyInformation.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblEncKeyInformation", "Encryption Key Information")
            btnPrint.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnPrint", "Print")
            ' The menu item deliberately uses the same "btnPrint" key as the button, so both
            ' always show the same caption.
            ToolStripMenuItem1.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnPrint", "Print")
            lblPrintNotes.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblPrintNotes", "*Important:  Your Encryption Key Information is displayed below.  Please print this page or write down the key info AND store it in a safe location.")
            lblUsername1.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblUserName", "Username")
            lblPassword1.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblPassword", "Password")
            lblAccountGroup1.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblAccountGroup", "Account Group")
            btnClose.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "btnClose", "Close")
            lblDateTime.Text = GetLanguageValues(strLangPath.ToString(), "SimpleInterface", "lblDateTime", "Date and Time")

            ' These two overrides must stay after the language file reads, or the file values
            ' would replace them.
            If clsProperty.Language = "English US" Then
                lblUsername1.Text = "Login"
                lblAccountGroup1.Text = "Group"
            End If
        Catch ex As Exception
            cLog.WriteLog(DateTime.Now.ToString, clsProperty.ProductVersion, "Change Culture" & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Repeats the btnPrint_Click steps; a change to one should be made in the other too.
    ''' </summary>
    Private Sub ToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ToolStripMenuItem1.Click
        ' Create a Bitmap and draw the form into it.
        MenuStrip1.Visible = False
        ToolStripMenuItem1.Visible = False
        btnPrint.Visible = False
        btnClose.Visible = False
        Me.Refresh()
        m_PrintBitmap = GetFormImage()

        ' Create the PrintDocument to print the Bitmap.
        m_PrintDocument = New PrintDocument()
        PrintDialog1.Document = m_PrintDocument

        ' Display the PrintDialog.
        If (PrintDialog1.ShowDialog() = DialogResult.OK) Then
            ' Print the bitmap.
            m_PrintDocument.Print()
            Me.Close()
        Else
            MenuStrip1.Visible = True
            ToolStripMenuItem1.Visible = True
            btnPrint.Visible = True
            btnClose.Visible = True
        End If

    End Sub

    'function where we fetch the values of language tags just like in form's initcomponent way to announce the fucntion
    'accepts 4 parameters ;EX. Culture\English US\English US.ini   Section   Key   DefaultValue
    Public Function GetLanguageValues(ByVal FilePath As String, ByVal Section As String, ByVal Key As String, ByVal DefaultValue As String) As String
        'begin reading values from ini
        Dim ini As New clsINIReadWrite
        Return ini.INIRead(FilePath, Section, Key, DefaultValue)
        'end reading
        'v2.5.13.1 Enables custom language file. 
    End Function
End Class
