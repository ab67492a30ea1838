''' <summary>
''' Shows one activity record for editing and writes the edits back through DBMgr. A constructor
''' stores the record and Load copies its values into the controls. The save button checks the
''' quantity and description, copies the control values back into the record and its tool record,
''' updates both in the database, then closes. Cancel closes without changing the record.
''' </summary>
Public Class frmEditToolRecord

    ''' <summary>
    ''' Set only by the constructor that takes a record. Load reads it and save writes its fields.
    ''' </summary>
    Private FENROZA_AR As FENROZAActivityRecord

    Private Sub frmEditToolRecord_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        PopulateItemFields()
    End Sub

    Private Sub PopulateItemFields()
        Try
            ' With no record, every control keeps its designer value.
            If FENROZA_AR IsNot Nothing Then
                lblTagID.Text = FENROZA_AR.TagID
                txtRemarks.Text = FENROZA_AR.Remarks
                txtQuantityCheckedIn.Text = FENROZA_AR.Quantity.ToString
                chkInspected.Checked = FENROZA_AR.Inspected
                chkLanyard.Checked = FENROZA_AR.Lanyard
                ' Disposition 0 leaves the radios as the designer set them, with rbDispo1
                ' checked.
                Select Case FENROZA_AR.Disposition
                    Case 0
                    Case 1
                        rbDispo1.Checked = True
                    Case 2
                        rbDispo2.Checked = True
                    ' Dispositions 2 and 3 both check rbDispo2, and save turns rbDispo2 into 3, so
                    ' a record loaded with 2 is written back as 3.
                    Case 3
                        rbDispo2.Checked = True
                End Select

                ' Only an attached tool record supplies a description. Otherwise just the record's
                ' own ToolId fills the ID box and the description keeps its designer text.
                If Not FENROZA_AR.ToolRec Is Nothing Then
                    txtDescription.Text = FENROZA_AR.ToolRec.Description
                    txtToolID.Text = FENROZA_AR.ToolRec.ToolId
                Else
                    txtToolID.Text = FENROZA_AR.ToolId
                End If


                'Pictures
                picTool.ImageLocation = ""
                ' Both image sources are cleared first so an earlier photo does not stay on screen
                ' when this record has none.
                picTool.Image = Nothing

                If Not FENROZA_AR.Photos Is Nothing Then
                    If FENROZA_AR.Photos.Count = 0 Then
                        lblPictureTotal.Text = "0 Photos"
                        ' Returning here with zero photos skips setting picTool.Tag below.
                        Exit Sub
                    Else
                        Try
                            ' Any failure while stopping the camera is swallowed so the photos
                            ' still display.
                            VideoCam.Stop()
                        Catch ex As Exception
                        End Try

                        lblPictureTotal.Text = FENROZA_AR.Photos.Count.ToString & " Photos"
                        ' Only the first photo is loaded, while the label reports the full count.
                        picTool.ImageLocation = FENROZA_AR.Photos.Item(0)
                    End If
                End If

                ' The photo list is kept on Tag, and Tag is Nothing when the record has no list.
                picTool.Tag = FENROZA_AR.Photos
            End If
        Catch ex As Exception
            MsgBox(ex.Message)
        End Try
    End Sub

    Public Sub New(ByVal ActRec As FENROZAActivityRecord)
        InitializeComponent()
        Me.FENROZA_AR = ActRec

    End Sub

    ''' <summary>
    ''' FENROZA_AR stays Nothing here, so the fields keep their designer defaults on load.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    Private Sub btnSaveItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSaveItem.Click
        Try
            ' An empty and a non-numeric quantity get the same message. IsNumeric accepts text
            ' such as "2.5", which CInt later rounds to 2.
            If Not txtQuantityCheckedIn.Text = "" Then
                If Not IsNumeric(txtQuantityCheckedIn.Text) Then
                    MsgBox("You must enter a valid quantity", , "Enter Quantity")
                    txtQuantityCheckedIn.Focus()
                    Exit Sub
                End If
            Else
                MsgBox("You must enter a valid quantity", , "Enter Quantity")
                txtQuantityCheckedIn.Focus()
                Exit Sub
            End If
            If txtDescription.Text = "" Then
                MsgBox("You must enter a description for this item", , "Enter Description")
                txtDescription.Focus()
                Exit Sub
            End If
            If Not FENROZA_AR.ToolRec Is Nothing Then
                FENROZA_AR.ToolRec.Description = txtDescription.Text
            End If
            FENROZA_AR.Remarks = txtRemarks.Text
            FENROZA_AR.Quantity = CInt(txtQuantityCheckedIn.Text)
            FENROZA_AR.Inspected = chkInspected.Checked
            FENROZA_AR.Lanyard = chkLanyard.Checked
            ' If neither radio is checked, the stored disposition is left unchanged.
            If rbDispo1.Checked Then
                FENROZA_AR.Disposition = 1
            End If
            If rbDispo2.Checked Then
                'If they will be installing they item, the disposition is "Removed"
                FENROZA_AR.Disposition = 3
            End If
            ' The tool update runs only after the activity record saved. A missing tool record is
            ' reported as an error even though the activity record was already written.
            If DBMgr.UpdateFENROZARecord(FENROZA_AR) Then
                If Not FENROZA_AR.ToolRec Is Nothing Then
                    If Not DBMgr.UpdateTool(FENROZA_AR.ToolRec) Then
                        MsgBox("Error updating Tool Record")
                    End If
                Else
                    MsgBox("Error updating Tool information")
                End If

            Else
                MsgBox("Error Updating FENROZA Activity Record.  Record was not updated")
            End If
            ' The form closes after any database result, but stays open when an exception is
            ' raised.
            Me.Close()
        Catch ex As Exception
            MsgBox("Error saving item:  " & ex.Message)
        End Try
    End Sub

    Private Sub btnCancelDetails_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnCancelDetails.Click
        Me.Close()
    End Sub



End Class
