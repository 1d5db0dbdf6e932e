''' <summary>
''' A WPF dialog that adds or edits one contact for the client found from a case code. Construction
''' runs DoNew, which looks up the client code with an XML matter search, copies a contact by email
''' address onto that client, builds the window, and then calls PopulateDialog to fill the fields
''' and the marital status list from the stored contact. btnOk_Click writes every field into one CC
''' element and saves it, inserting when mnNumContact is 0 and updating otherwise. The Cancelled
''' flag is cleared only by OK, and the Closing handler reads it to decide whether the contact
''' numbered mnNumContact is sent for deletion.
''' </summary>
Class KHMaintainClientContact

   Private msClientCode As String = String.Empty
   ''' <summary>
   ''' Zero means there is no stored contact yet. It is set from AddedClientContactNumber in DoNew
   ''' or in the OK insert, and it is read by PopulateDialog, the save and the Closing handler.
   ''' </summary>
   Private mnNumContact As Int32 = 0
   ''' <summary>
   ''' Holds the code from the MStatus column. It stays empty unless a stored contact supplied one,
   ''' and when it is set PopulateMaritalStatus preselects the matching entry.
   ''' </summary>
   Private msSelectedMaritalStatus As String = String.Empty
   ''' <summary>
   ''' Built by MaritalStatus.GetMaritalStatuses. Its Values fill the combo box, and it is looked up
   ''' with msSelectedMaritalStatus to find the item to select.
   ''' </summary>
   Private moMaritalStatuses As Dictionary(Of String, MaritalStatus)
   Private mbNewError As Boolean = False

   ''' <summary>
   ''' Starts True and is cleared only in btnOk_Click, so closing by Cancel, the title bar or any
   ''' other route counts as cancelled in the Closing handler.
   ''' </summary>
   Public Cancelled As Boolean = True


   ''' <summary>
   ''' Lets the caller read the contact number after the dialog closes, including a number assigned
   ''' by the OK insert.
   ''' </summary>
   Public ReadOnly Property LastUpdatedContactNumber() As Integer
      Get
         Return mnNumContact
      End Get
   End Property

   Private Sub DoNew(ByVal sCaseCode As String, ByVal nNumContact As Int32, ByVal sEmailAddress As String)


      Dim oXML As New System.Xml.XmlDocument
      Dim oRoot As System.Xml.XmlElement
      Dim oChild1 As System.Xml.XmlElement
      Dim oChild2 As System.Xml.XmlElement
      Dim oAttribute As System.Xml.XmlAttribute


      ' Builds <search><andor><andorfield name="code" andor="and" search=case
      ' code/></andor></search>, a single-condition filter that is passed as one string to the
      ' matter search procedure.
      oRoot = oXML.CreateElement("search")
      oXML.AppendChild(oRoot)

      oChild1 = oXML.CreateElement("andor")
      oRoot.AppendChild(oChild1)

      oChild2 = oXML.CreateElement("andorfield")
      oChild1.AppendChild(oChild2)

      oAttribute = oXML.CreateAttribute("name")
      oAttribute.Value = "code"
      oChild2.Attributes.SetNamedItem(oAttribute)

      oAttribute = oXML.CreateAttribute("andor")
      oAttribute.Value = "and"
      oChild2.Attributes.SetNamedItem(oAttribute)

      oAttribute = oXML.CreateAttribute("search")
      oAttribute.Value = sCaseCode
      oChild2.Attributes.SetNamedItem(oAttribute)


      Dim oParm1 As New OleDb.OleDbParameter("Search", OleDb.OleDbType.VarChar) : oParm1.Value = oXML.OuterXml()


      Dim parms As OleDb.OleDbParameter() = {oParm1}
      Dim oDS As DataSet = Nothing
      Try
         ' Any exception is swallowed, so a failed search reaches the Nothing check below in the
         ' same way as an empty reply.
         oDS = Globals.KHD.FillDataSetWithoutTransaction("[dbo].[ky_NETSPXMLMatterSearch2]", parms, True)
      Catch
      End Try

      If oDS Is Nothing Then
         mbNewError = True
         Return
      End If

      Try
         ' Only the first row's client code is used. With no rows the indexer throws and the error
         ' is ignored, so msClientCode stays empty and the check below stops construction.
         msClientCode = oDS.Tables(0).Rows(0)("ClientCode").ToString().Trim()
      Catch
      End Try
      Try
         oDS.Dispose()
      Catch
      End Try
      oDS = Nothing

      If String.IsNullOrEmpty(msClientCode) Then
         mbNewError = True
         Return
      End If

      Dim oParm2 As New OleDb.OleDbParameter("EmailAddress", OleDb.OleDbType.VarChar, 100) : oParm2.Value = sEmailAddress
      Dim oParm3 As New OleDb.OleDbParameter("NewCase", OleDb.OleDbType.VarChar, 10) : oParm3.Value = msClientCode

      parms = {oParm2, oParm3}
      Try
         ' Copies the contact with this email address onto the found client and returns the new
         ' contact's number. This call runs even when the email address is empty.
         oDS = Globals.KHD.FillDataSet("[dbo].[ky_NETSPCopyClientContactByEmailToNewClient]", parms, True)
      Catch
      End Try

      If oDS Is Nothing Then
         mbNewError = True
         Return
      End If

      Try
         ' If the column is missing or not numeric, mnNumContact keeps its earlier value, which is
         ' 0 on a fresh instance, and the dialog then opens as a blank new contact.
         mnNumContact = CInt(oDS.Tables(0).Rows(0)("AddedClientContactNumber"))
      Catch
      End Try
      Try
         oDS.Dispose()
      Catch ex As Exception

      End Try
      oDS = Nothing

      InitializeComponent()
      ' Controls exist only after InitializeComponent, so the email prefill and PopulateDialog
      ' must come after it. The early returns above skip both.
      If Not String.IsNullOrEmpty(sEmailAddress) Then
         tbEmailAddress.Text = sEmailAddress
      End If
      ' When a contact number was obtained, PopulateDialog overwrites the prefilled email with the
      ' stored value.
      PopulateDialog()

   End Sub

   ''' <summary>
   ''' sCaseCode is passed to DoNew as the search value for the client lookup.
   ''' </summary>
   Public Sub New(ByVal sCaseCode As String)

      DoNew(sCaseCode, 0, String.Empty)

   End Sub

   Public Sub New(ByVal sCaseCode As String, ByVal nNumContact As Int32)

      DoNew(sCaseCode, nNumContact, String.Empty)
   End Sub

   Public Sub New(ByVal sCaseCode As String, ByVal nNumContact As Int32, ByVal sEmailAddress As String)

      DoNew(sCaseCode, 0, sEmailAddress)

   End Sub

   Private Sub KHMaintainClientContact_Activated(sender As Object, e As EventArgs) Handles Me.Activated

   End Sub

   Private Sub KHMaintainClientContact_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
      ' If cancelled
      If Cancelled Then
         ' Cancelled is still True here and a contact number is held, so the row for this client
         ' and number is passed to the delete procedure, whether it was copied in during
         ' construction or loaded for editing. The output @Result is not read.
         If mnNumContact > 0 Then
            Dim oParm1 As New OleDb.OleDbParameter("@ClientCode", OleDb.OleDbType.VarChar, 20) : oParm1.Value = msClientCode
            Dim oParm2 As New OleDb.OleDbParameter("@NumContact", OleDb.OleDbType.Integer) : oParm2.Value = mnNumContact
            Dim oParm3 As New OleDb.OleDbParameter("@Result", OleDb.OleDbType.VarChar, 10) : oParm3.Value = String.Empty : oParm3.Direction = ParameterDirection.Output

            Dim parms As OleDb.OleDbParameter() = {oParm1, oParm2, oParm3}

            Globals.KHD.ExecuteNonQuery("[dbo].[ky_NETCONDeleteOtherContacts]", parms, True)

         End If
      End If


   End Sub

   Private Sub KHMaintainClientContact_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded
      'Disable minimize
      Globals.DisableMinimizeButton(Me)

   End Sub

   Private Sub PopulateDialog()
      ' Zero means there is nothing to load, but the marital status list is still built below.
      If mnNumContact <> 0 Then

         Dim oParm1 As New OleDb.OleDbParameter("ClientCode", OleDb.OleDbType.VarChar, 10) : oParm1.Value = msClientCode
         Dim oParm2 As New OleDb.OleDbParameter("CLNUMCONTACT", OleDb.OleDbType.Integer) : oParm2.Value = mnNumContact

         Dim parms As OleDb.OleDbParameter() = {oParm1, oParm2}
         Dim oDS As DataSet = Nothing
         Try
            oDS = Globals.KHD.FillDataSetWithoutTransaction("[dbo].[ky_NETCONFetchOtherContactDetails2]", parms, True)
         Catch
         End Try

         If oDS IsNot Nothing Then
            Try
               ' All assignments share one Try, so a missing column or a failed conversion stops
               ' filling at that field while earlier fields keep their values.
               With oDS.Tables(0).Rows(0)
                  tbAddress.Text = .Item("Address").ToString().Trim()
                  tbCLINITS.Text = .Item("Initials").ToString().Trim()
                  tbCLNAMECON.Text = .Item("FullName").ToString().Trim()
                  tbCLSALUTE.Text = .Item("Salutation").ToString().Trim()
                  tbCLTITLE.Text = .Item("Title").ToString().Trim()
                  tbCounty.Text = .Item("County").ToString().Trim()
                  tbEmailAddress.Text = .Item("EmailAddress").ToString().Trim()
                  tbFaxNumber.Text = .Item("FaxNumber").ToString().Trim()
                  tbFIRSTNAME.Text = .Item("FirstName").ToString().Trim()
                  tbHomePhone.Text = .Item("HomePhone").ToString().Trim()
                  tbMobile.Text = .Item("Mobile").ToString().Trim()
                  tbOccupation.Text = .Item("Occupation").ToString().Trim()
                  tbPostalCode.Text = .Item("PostalCode").ToString().Trim()
                  tbDXREF.Text = .Item("DXREF").ToString().Trim()
                  tbPPSNo.Text = .Item("PPSNumber").ToString().Trim()
                  tbSURNAME.Text = .Item("Surname").ToString().Trim()
                  tbWorkPhone.Text = .Item("WorkPhone").ToString().Trim()

                  tbBankName.Text = .Item("BankName").ToString().Trim()
                  tbBankAddress.Text = .Item("BankAddress").ToString().Trim()
                  tbBankSortCode.Text = .Item("BankSortCode").ToString().Trim()
                  tbBankAccNo.Text = .Item("BankAccNo").ToString().Trim()
                  tbIBAN.Text = .Item("IBAN").ToString().Trim()
                  tbBIC.Text = .Item("BIC").ToString().Trim()
                  ' These codes mirror the ones written by btnOk_Click. A null, the saved "O" or
                  ' any unknown code all select rbOther.
                  If .IsNull("BankType") Then
                     rbOther.IsChecked = True
                  Else
                     Select Case .Item("BankType")
                        Case "B" : rbBOI.IsChecked = True
                        Case "A" : rbAIB.IsChecked = True
                        Case "E" : rbEBS.IsChecked = True
                        Case "K" : rbKBC.IsChecked = True
                        Case "I" : rbPTSB.IsChecked = True
                        Case "U" : rbULS.IsChecked = True
                        Case Else : rbOther.IsChecked = True
                     End Select
                  End If
                  If Not .IsNull("MStatus") Then
                     msSelectedMaritalStatus = .Item("MStatus").ToString().Trim()
                  End If
                  If Not .IsNull("DOB") Then
                     dpDob.SelectedDate = .Item("DOB")
                  End If
                  If Not .IsNull("DateofDeath") Then
                     dpDateofDeath.SelectedDate = .Item("DateofDeath")
                  End If
                  If Not .IsNull("MarriageDate") Then
                     dpMarrigeDate.SelectedDate = .Item("MarriageDate")
                  End If
               End With
            Catch
            End Try

            'Dispose
            Try
               oDS.Dispose()
            Catch
            End Try
            oDS = Nothing

         End If

      End If

      PopulateMaritalStatus()

   End Sub

   Private Sub PopulateMaritalStatus()
      ' Passing the selected code lets GetMaritalStatuses build its list with that code in view.
      ' An item is selected only if the code is a key in the result.
      moMaritalStatuses = MaritalStatus.GetMaritalStatuses(msSelectedMaritalStatus)

      cbMaritalStatus.ItemsSource = moMaritalStatuses.Values
      If moMaritalStatuses.ContainsKey(msSelectedMaritalStatus) Then
         cbMaritalStatus.SelectedItem = moMaritalStatuses(msSelectedMaritalStatus)
      End If
   End Sub

   Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
      ' Closing here leaves Cancelled True, so the Closing handler runs the delete for any contact
      ' number held.
      Window.GetWindow(Me).Close()
   End Sub

   Private Sub SetXMLValue(ByVal oXML As System.Xml.XmlDocument, ByVal oRoot As System.Xml.XmlElement, ByVal sFieldName As String, ByVal sValue As String)
      ' A value of Nothing adds no attribute, while an empty string adds an empty one.
      ' SetNamedItem replaces any attribute of the same name, so a later call for the same field
      ' wins.
      If sValue IsNot Nothing Then
         Dim oAttribute As System.Xml.XmlAttribute

         oAttribute = oXML.CreateAttribute(sFieldName)
         oAttribute.Value = sValue
         oRoot.Attributes.SetNamedItem(oAttribute)
      End If
   End Sub

   Private Sub SetXMLValue(ByVal oXML As System.Xml.XmlDocument, ByVal oRoot As System.Xml.XmlElement, ByVal oControl As Object)
      ' TextBox
      Dim oTextBox As TextBox = TryCast(oControl, TextBox)
      If oTextBox IsNot Nothing Then
         ' The attribute name is the control name minus its two-letter prefix, so tbCLINITS gives
         ' CLINITS and dpDob gives Dob, and renaming a control changes the saved field name. Text
         ' boxes are always written, even when blank.
         Dim sFieldName As String = oTextBox.Name.Substring(2)
         SetXMLValue(oXML, oRoot, sFieldName, oTextBox.Text.Trim)
         Exit Sub
      End If
      Dim oDatePicker As DatePicker = TryCast(oControl, DatePicker)
      If oDatePicker IsNot Nothing Then
         If oDatePicker.SelectedDate IsNot Nothing Then
            Dim sFieldName As String = oDatePicker.Name.Substring(2)
            ' The yyyyMMdd format gives a fixed eight-digit value: a four-digit year followed by a
            ' two-digit month and day with no separators. A picker with no date writes nothing.
            SetXMLValue(oXML, oRoot, sFieldName, CDate(oDatePicker.SelectedDate).ToString("yyyyMMdd"))
            Exit Sub
         End If
      End If
      Dim oComboBox As ComboBox = TryCast(oControl, ComboBox)
      ' Only this combo box is recognised. Its selected item's Code is written under the attribute
      ' name shown, and no selection writes nothing.
      If oComboBox Is cbMaritalStatus Then
         Dim oMaritalStatus As MaritalStatus = TryCast(cbMaritalStatus.SelectedItem, MaritalStatus)
         If oMaritalStatus IsNot Nothing Then
            SetXMLValue(oXML, oRoot, "MartialStatus", oMaritalStatus.Code)
         End If
      End If
   End Sub

   Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click

      ' Set first so that the Closing raised by the final Close does not delete the contact. The
      ' early returns below leave it False while the dialog stays open.
      Cancelled = False

      Dim oXML As New System.Xml.XmlDocument
      Dim oRoot As System.Xml.XmlElement

      oRoot = oXML.CreateElement("CC")
      oXML.AppendChild(oRoot)

      SetXMLValue(oXML, oRoot, "CLCODE", msClientCode)
      ' No CLNUMCONTACT attribute is written on the insert branch below. When a number is held, it
      ' is written and the save is an update.
      If mnNumContact > 0 Then
         SetXMLValue(oXML, oRoot, "CLNUMCONTACT", mnNumContact.ToString())
      End If

      SetXMLValue(oXML, oRoot, tbAddress)
      SetXMLValue(oXML, oRoot, tbCLINITS)
      SetXMLValue(oXML, oRoot, tbCLNAMECON)
      SetXMLValue(oXML, oRoot, tbCLSALUTE)
      SetXMLValue(oXML, oRoot, tbCLTITLE)
      SetXMLValue(oXML, oRoot, tbCounty)
      SetXMLValue(oXML, oRoot, tbEmailAddress)
      SetXMLValue(oXML, oRoot, tbFaxNumber)
      SetXMLValue(oXML, oRoot, tbFIRSTNAME)
      SetXMLValue(oXML, oRoot, tbHomePhone)
      SetXMLValue(oXML, oRoot, tbMobile)
      SetXMLValue(oXML, oRoot, tbOccupation)
      SetXMLValue(oXML, oRoot, tbPostalCode)
      SetXMLValue(oXML, oRoot, tbDXREF)
      SetXMLValue(oXML, oRoot, tbPPSNo)
      SetXMLValue(oXML, oRoot, tbSURNAME)
      SetXMLValue(oXML, oRoot, tbWorkPhone)

      SetXMLValue(oXML, oRoot, dpDateofDeath)
      SetXMLValue(oXML, oRoot, dpDob)
      SetXMLValue(oXML, oRoot, dpMarrigeDate)
      SetXMLValue(oXML, oRoot, cbMaritalStatus)

      SetXMLValue(oXML, oRoot, tbBankName)
      SetXMLValue(oXML, oRoot, tbBankAddress)
      SetXMLValue(oXML, oRoot, tbBankSortCode)
      SetXMLValue(oXML, oRoot, tbBankAccNo)
      SetXMLValue(oXML, oRoot, tbIBAN)
      SetXMLValue(oXML, oRoot, tbBIC)

      ' Select Case True takes the first checked button in this order. With none checked BankType
      ' is O, which PopulateDialog shows as rbOther.
      Select Case True
         Case rbBOI.IsChecked : SetXMLValue(oXML, oRoot, "BankType", "B")
         Case rbAIB.IsChecked : SetXMLValue(oXML, oRoot, "BankType", "A")
         Case rbEBS.IsChecked : SetXMLValue(oXML, oRoot, "BankType", "E")
         Case rbKBC.IsChecked : SetXMLValue(oXML, oRoot, "BankType", "K")
         Case rbPTSB.IsChecked : SetXMLValue(oXML, oRoot, "BankType", "I")
         Case rbULS.IsChecked : SetXMLValue(oXML, oRoot, "BankType", "U")
         Case Else : SetXMLValue(oXML, oRoot, "BankType", "O")
      End Select

      Dim oDS As DataSet = Nothing
      Dim oParm1 As New OleDb.OleDbParameter("XML", OleDb.OleDbType.VarChar) : oParm1.Value = oXML.OuterXml()
      Dim parms As OleDb.OleDbParameter() = {oParm1}
      If mnNumContact = 0 Then
         ' ADD NEW RECORD (set mnNumContact)
         Try
            oDS = Globals.KHD.FillDataSet("[dbo].[ky_NETSPXMLSaveClientContact]", parms, True)
         Catch ex As Exception
            ' Nothing was saved: the dialog stays open, as when no number comes back below.
            Return
         End Try
         If oDS IsNot Nothing Then
            Try
               ' The new number becomes mnNumContact, so LastUpdatedContactNumber reports it. If
               ' it stays 0 the method returns and the dialog remains open.
               mnNumContact = CInt(oDS.Tables(0).Rows(0)("AddedClientContactNumber"))
            Catch ex As Exception
            End Try
            Try
               oDS.Dispose()
            Catch
            End Try
            oDS = Nothing
            If mnNumContact = 0 Then Return
         End If
      Else
         ' SAVE EXISTING RECORD
         Globals.KHD.ExecuteNonQuery("[dbo].[ky_NETSPXMLSaveClientContact]", parms, True)
      End If

      ' Reached after an update, after a successful insert, or after an insert whose data set came
      ' back Nothing. In each case DialogResult True tells the caller the save ran.
      Window.GetWindow(Me).DialogResult = True
      Window.GetWindow(Me).Close()

   End Sub


End Class
