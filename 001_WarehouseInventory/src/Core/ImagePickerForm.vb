' A modal dialog that fills its error label and title from the ImageFolder value and gives both of
' its buttons background images embedded in the assembly. Set ImageFolder before showing the form,
' because the load handler formats that value into the text only once. LoadEmbeddedImage reads a
' manifest resource from the executing assembly. ShowPickerDialog reports whether the dialog
' closed with OK.
Namespace Core
Partial Friend NotInheritable Class ImagePickerForm
   Inherits System.Windows.Forms.Form

   Friend _imageFolder As String = Elements.DefaultLicenseFile

   Public Sub New()
      InitializeComponent()
   End Sub

   ''' <summary>
   ''' Path must be the full manifest resource name. A missing resource or an unreadable image makes
   ''' this return Nothing instead of throwing.
   ''' </summary>
   Friend Shared Function LoadEmbeddedImage(ByVal Path As String) As Bitmap
      Try
         Dim Bmp As Bitmap
         Dim ResourceStub As String = String.Empty
         Dim Stream As IO.Stream = System.Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(Path)
         Using Stream
            ' A bitmap read from a stream needs that stream for its whole life, so a copy that
            ' does not is returned.
            Using Img As Image = Drawing.Bitmap.FromStream(Stream)
               Bmp = New Bitmap(Img)
            End Using
         End Using
         Return Bmp
      Catch
      End Try
      Return Nothing
   End Function

   Private Sub ImagePickerForm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
      Dim Msg As String = Elements.NoLicense
      LicenseError.Text = String.Format(Msg, _imageFolder)
      Dim Caption As String = "{0}"
      Me.Text = String.Format(Caption, _imageFolder)
      Try
         ' Each button tries its focused image first and falls back to the plain image when that
         ' load returns Nothing.
         OKButton.BackgroundImage = LoadEmbeddedImage(Elements.OKFocusedImage)
         If OKButton.BackgroundImage Is Nothing Then
            OKButton.BackgroundImage = LoadEmbeddedImage(Elements.OKImage)
         End If
         CancelActionButton.BackgroundImage = LoadEmbeddedImage(Elements.CancelFocusedImage)
         If CancelActionButton.BackgroundImage Is Nothing Then
            CancelActionButton.BackgroundImage = LoadEmbeddedImage(Elements.CancelImage)
         End If
      Catch
      End Try
   End Sub

   Public Property ImageFolder() As String
      Get
         Return _imageFolder
      End Get
      Set(ByVal value As String)
         _imageFolder = value
      End Set
   End Property

   Public Function ShowPickerDialog(ByVal Owner As IWin32Window) As Boolean
      Dim Result As DialogResult = ShowDialog(Owner)
      ' Returns True only when the form closed with DialogResult.OK, so any other close, such as
      ' Cancel, gives False.
      Return Me.DialogResult = System.Windows.Forms.DialogResult.OK
   End Function

End Class
End Namespace
