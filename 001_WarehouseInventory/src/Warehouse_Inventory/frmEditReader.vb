Namespace Warehouse_Inventory
Public Class frmEditReader
	Const SERIAL_NUMBER_PATTERN As String = "^[0-9]{3}-[0-9]{2}-[0-9]{2}-[0-9]{4}$"

#Region " Member variables "
	''' <summary>
	''' The same context is used to load, check and update, so a fetched row stays tracked until
	''' SubmitChanges.
	''' </summary>
	Dim _CodeDB As New RFIDWarehouseDB(My.Settings.LocalDbConnectionString)
	Dim _RdrSN As String
	Dim _RdrInfo As ReaderInfo
	Dim vldrReaderInfo As RenleTro.Windows.Forms.FormValidator
#End Region

#Region " Constructors "
	Public Sub New(ByVal RdrSN As String)
		' This call is required by the designer.
		InitializeComponent()

		_RdrSN = RdrSN
	End Sub
#End Region

#Region " Properties "
	Public Property RdrInfo() As ReaderInfo
		Get
			Return _RdrInfo
		End Get
		Set(ByVal value As ReaderInfo)
			_RdrInfo = value
		End Set
	End Property
#End Region

#Region " Form Event Handlers "

	''' <summary>
	''' Form Load Event Handler
	''' </summary>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
		MyBase.OnLoad(e)

		' This runs before LoadReaderInfo, so the title reflects a reader set through RdrInfo, not
		' the database lookup.
		Me.Text = If(_RdrInfo IsNot Nothing, My.Resources.ReaderFormTitle, My.Resources.NewReaderFormTitle) & My.Resources.Reader_Form_Title_Addon

		LoadReaderInfo()
	End Sub

	''' <summary>
	''' Form Closing
	''' </summary>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Protected Overrides Sub OnFormClosing(ByVal e As System.Windows.Forms.FormClosingEventArgs)
		MyBase.OnFormClosing(e)
	End Sub

	''' <summary>
	''' OK Button Click Event Handler
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OkButton.Click
		If vldrReaderInfo.AllControlsAreValid Then
			' If we made it here, then all fields have been validated to allow
			' the changes to be saved.

			' Validate that a unique reader is being saved to the database
			If ValidateUniqueReader() Then

				' Start by popoulating the member variable with whatever is on the form
				' so we only have one place to populate the database values from.
				PopulateMemberVariable()

				' The serial box is enabled only when no reader matched the constructor's serial,
				' so this tells a new reader from an existing one.
				If SerialNumberTextBox.Enabled Then

				Else
					' Copy the form values onto the row fetched through _CodeDB so LINQ to SQL
					' tracks the change. _RdrInfo is a new object not attached to the context, so
					' saving it directly would not update the row. First throws if no reader with
					' this serial is left, and the Catch below reports it.
					Try
						Dim _rdr As ReaderInfo = _CodeDB.Readers.Where(Function(rdr) rdr.SerialNumber = _RdrInfo.SerialNumber).Select(Function(rdr) rdr).First

						' Cycle through our columns, updating them accordingly to save.
						_rdr.IPAddress = _RdrInfo.IPAddress
						_rdr.Enabled = _RdrInfo.Enabled
						_rdr.ReaderName = _RdrInfo.ReaderName
						_rdr.MACAddress = _RdrInfo.MACAddress
						_rdr.License = _RdrInfo.License

						' Send changes to the database.
						_CodeDB.SubmitChanges()
					Catch ex As Exception
						Dim saveResult As DialogResult = MessageBox.Show(My.Resources.ReaderUpdateErrorMessage & ex.Message)
						' Nothing was saved, so the dialog stays open instead of returning OK.
						Return
					End Try

				End If

				Me.DialogResult = Windows.Forms.DialogResult.OK
				Me.Close()
			End If
		End If
	End Sub

	''' <summary>
	''' Cancel Button Click Event Handler
	''' </summary>
	''' <param name="sender"></param>
	''' <param name="e"></param>
	''' <remarks></remarks>
	Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelButton.Click
		Me.DialogResult = Windows.Forms.DialogResult.Cancel
		Me.Close()
	End Sub

#End Region

#Region " Event Handlers "
	Private Sub FormValidationHandler(ByVal control As Control, ByVal IsValid As Boolean)
		' OK stays enabled only while the whole form is valid, and this is rechecked after every
		' control is validated.
		OkButton.Enabled = vldrReaderInfo.AllControlsAreValid
	End Sub
#End Region

#Region " Private Methods "

	''' <summary>
	''' Load Reader Information
	''' </summary>
	''' <remarks></remarks>
	Private Sub LoadReaderInfo()
		' FirstOrDefault returns Nothing when no reader has this serial, and the form then treats
		' it as a new reader.
		_RdrInfo = _CodeDB.Readers.Where(Function(rdr) rdr.SerialNumber = _RdrSN).Select(Function(rdr) rdr).FirstOrDefault

		'Initialize the validator for the form
		vldrReaderInfo = New RenleTro.Windows.Forms.FormValidator
		AddHandler vldrReaderInfo.ControlValidated, AddressOf FormValidationHandler

		' The serial number can only be entered for a new reader
		SerialNumberTextBox.Enabled = (_RdrInfo Is Nothing)

		' Use an empty reader by default, for a new reader
		Dim _rdr As New ReaderInfo
		If _RdrInfo IsNot Nothing Then
			_rdr = _RdrInfo
		End If

		' Set form values from readerinfo variables.
		ReaderEnabledCheckBox.Checked = _rdr.Enabled
		Call vldrReaderInfo.AddCustomRegEx(SerialNumberTextBox, _rdr.SerialNumber, SERIAL_NUMBER_PATTERN)
		Call vldrReaderInfo.AddNotBlank(NameTextBox, _rdr.ReaderName)
		Call vldrReaderInfo.AddNotBlank(MacAddressTextBox, _rdr.MACAddress)
		Call vldrReaderInfo.AddCustom(LicenseRichTextBox, _rdr.License, Nothing)
		Call vldrReaderInfo.AddCustom(IpAddressTextBox, _rdr.IPAddress, Nothing)

	End Sub

	Private Function ValidateUniqueReader() As Boolean
		' The value is trimmed to match the trimmed value that is saved.
		Dim serialNumber As String = Trim(SerialNumberTextBox.Text)
		Dim result As DialogResult

		' Validate that no duplicate serial numbers exist, return error if found.
		If SerialNumberTextBox.Enabled Then
			' Only new readers are checked, because an existing reader's serial cannot be edited.
			Dim _rdrQuery As IQueryable(Of ReaderInfo) = _
				_CodeDB.Readers.Where(Function(rdr) rdr.SerialNumber = serialNumber).Select(Function(rdr) rdr)
			If _rdrQuery.Count > 0 Then
				MessageBox.Show(String.Format(My.Resources.DuplicateSerialNumberErrorString, serialNumber), My.Resources.ProcessStateDialogTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
				Return False
			End If
		End If

		' Validate IP Address
		Dim ipAddress As String = Trim(IpAddressTextBox.Text)
		' The duplicate IP check runs only when the IP field passes its validator.
		If vldrReaderInfo.IsControlValid(IpAddressTextBox) Then
			' Excluding this reader's own serial lets an existing reader keep its current IP
			' without being reported as a duplicate.
			Dim _rdrQuery As IQueryable(Of ReaderInfo) = _
				_CodeDB.Readers.Where(Function(rdr) rdr.IPAddress = ipAddress AndAlso rdr.SerialNumber <> serialNumber).Select(Function(rdr) rdr)
			If _rdrQuery.Count > 0 Then
				Dim _reader As ReaderInfo = _rdrQuery.First
				MessageBox.Show(String.Format(My.Resources.DuplicateIPAddressErrorString, ipAddress, _reader.SerialNumber), My.Resources.ProcessStateDialogTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
				Return False
			End If
		End If

		' Validate MAC Address
		Dim macAddress As String = Trim(MacAddressTextBox.Text)
		If vldrReaderInfo.IsControlValid(MacAddressTextBox) Then
			Dim _rdrQuery As IQueryable(Of ReaderInfo) = _
				_CodeDB.Readers.Where(Function(rdr) rdr.MACAddress = macAddress AndAlso rdr.SerialNumber <> serialNumber).Select(Function(rdr) rdr)
			If _rdrQuery.Count > 0 Then
				Dim _reader As ReaderInfo = _rdrQuery.First
				result = MessageBox.Show(String.Format(My.Resources.DuplicateMACAddresssErrorString, macAddress, _reader.SerialNumber), My.Resources.ProcessStateDialogTitle, MessageBoxButtons.OK, MessageBoxIcon.Error)
				Return False
			End If
		End If

		' All validation has passed.
		Return True
	End Function

	''' <summary>
	''' Populate Member Variables with Form Values
	''' </summary>
	''' <remarks></remarks>
	Private Sub PopulateMemberVariable()
		' Set member variables with values read from form.
		If vldrReaderInfo.AllControlsAreValid Then
			' The caller reads the entered values through RdrInfo after the dialog closes.
			_RdrInfo = New ReaderInfo
			_RdrInfo.SerialNumber = Trim(SerialNumberTextBox.Text)
			_RdrInfo.ReaderName = Trim(NameTextBox.Text)
			_RdrInfo.License = Trim(LicenseRichTextBox.Text)
			_RdrInfo.IPAddress = Trim(IpAddressTextBox.Text)
			_RdrInfo.Enabled = ReaderEnabledCheckBox.Checked
			_RdrInfo.MACAddress = Trim(MacAddressTextBox.Text)
		End If
	End Sub

#End Region

End Class
End Namespace
