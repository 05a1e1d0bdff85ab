' Moves marriage-license parties and their parents from an ODBC source into destination storage,
' and drives the image-conversion pass from an OLE DB source. ProcessMarriagePartiesFromDBTable
' runs a bride query and then a groom query for one marriage. It passes each row to
' ProcessMarriageParties and gives the returned record ID to ProcessMarriagePartiesParents, which
' builds mother and father records from that same row. All three share one log list from the
' caller, and each writes the list to storage and clears it at its end on the paths noted below.
' ConvertImages reads settings from the main form and the destination Options table, selects
' documents, and passes each row to ProcessImages with a running count.
Imports DocuPro.LegalUtil
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports Atalasoft.Imaging
Imports ConversionStorage.DataController
Imports ConversionStorage.Domain
Imports ConversionReview.DataController
Imports ConversionReview.Domain
Imports System.Data.Odbc


Partial Module modMain

    ''' <summary>
    ''' Processes the bride rows and then the groom rows for the marriage whose key is read from dr;
    ''' every party row goes through the same two calls, with count and total giving its place in
    ''' its own bride or groom set. An error anywhere in the try stops the rest of the marriage and
    ''' becomes one exception log carrying iDocID and docNumToLog.
    ''' </summary>
    Public Sub ProcessMarriagePartiesFromDBTable(ByVal dr As OdbcDataReader, ByVal conSrc As OdbcConnection, ByVal conDest As Data.SqlClient.SqlConnection,
                                                 ByVal iDocID As Integer, ByVal docNumToLog As String,
                                                 ByVal logs As List(Of ConversionStorage.Domain.ConversionLog), ByVal licenseId As Integer?)

        Try
            '***** MARRIAGE PARTIES *****
            Dim oCmd As OdbcCommand = New OdbcCommand
            oCmd.Connection = conSrc

            Dim dt As New DataTable
            Dim da As New OdbcDataAdapter
            ' prepLog is a template passed to cleanText, so any log that cleaning adds is tagged
            ' with the Marriage section.
            Dim prepLog As ConversionLog = New ConversionLog() With {
               .ConversionSection = ConversionSections.Marriage.ToString
            }

            'Once the marriage id is determined from dr
            'get a list of parties

            Dim marriageID As String = getDataFieldAsInteger(dr, "")
            ' The integer becomes text when assigned, so an unreadable key becomes "0" and both
            ' queries then look for marriage 0.
            marriageID = cleanText(marriageID, logs, prepLog)

            '***** BUILD DB COMMAND STATEMENT *****
            Dim strSQL As String = "SELECT * FROM " &
                                   " WHERE  = ?"
            oCmd.CommandText = strSQL
            ' With ODBC the ? placeholder is bound by position, so the parameter name is only a
            ' label. This parameter stays on oCmd and is bound again by the groom query below.
            oCmd.Parameters.AddWithValue("@marriageID", marriageID)
            da.SelectCommand = oCmd
            ' The table is filled only to get the row count for prtCount; the rows themselves are
            ' read again through ExecuteReader, so the query runs twice.
            da.Fill(dt)

            Dim prtCount As Integer = dt.Rows.Count
            Dim prtCounter As Integer = 0

            Dim drBride As OdbcDataReader = oCmd.ExecuteReader
            While drBride.Read

                prtCounter += 1

                ' prtCounter is 1-based, so three bride rows reach the call as 1 of 3, 2 of 3 and
                ' 3 of 3.
                Dim brideID As Integer = ProcessMarriageParties(drBride, conDest, prtCounter, prtCount, logs, licenseId,
                                                               MarriagePartiesValidator.Type.Bride)
                ' Parents are stored against the ID returned for the bride. If storing the bride
                ' failed, that ID is 0 and the parents are not stored.
                If brideID > 0 Then ProcessMarriagePartiesParents(drBride, conDest, prtCounter, prtCount, logs, brideID)

            End While
            ' The bride reader is closed before oCmd runs again for the grooms, because an open
            ' reader still holds the command's connection.
            drBride.Close()

            '***** BUILD DB COMMAND STATEMENT *****
            strSQL = "SELECT * FROM " &
                     " WHERE  = ?"
            ' Only the text is replaced; the marriage ID parameter added earlier is still in
            ' oCmd.Parameters and fills this query's ? as well.
            oCmd.CommandText = strSQL
            da.SelectCommand = oCmd
            ' The bride rows are cleared first so the count is the groom rows alone.
            dt.Clear()
            da.Fill(dt)

            prtCount = dt.Rows.Count
            ' The counter restarts, so groom rows are numbered against the groom total, e.g. 1 of
            ' 2 and 2 of 2.
            prtCounter = 0

            Dim drGroom As OdbcDataReader = oCmd.ExecuteReader
            While drGroom.Read

                prtCounter += 1

                Dim groomID As Integer = ProcessMarriageParties(drGroom, conDest, prtCounter, prtCount, logs, licenseId,
                                                               MarriagePartiesValidator.Type.Groom)
                If groomID > 0 Then ProcessMarriagePartiesParents(drGroom, conDest, prtCounter, prtCount, logs, groomID)

            End While

            drGroom.Close()

            oCmd.Dispose()

        Catch ex As Exception
            ' Logged under the Parties section, while prepLog tags cleaning logs with Marriage.
            Dim conversionLog As ConversionLog = New ConversionLog() With {
                .DocID = iDocID,
                .DocNumber = docNumToLog,
                .OriginalValue = String.Empty,
                .NewValue = String.Empty,
                .Exception = ex.Message,
                .InnerException = String.Empty,
                .Comment = "Exception occurred writing marraige party record",
                .ConversionSection = ConversionSections.Parties.ToString(),
                .Type = EventType.Exception.ToString()
            }
            logs.Add(conversionLog)
        End Try

        ' Runs on success and failure alike, so logs that ProcessMarriageParties left in the
        ' shared list on its success path are written here.
        If logs.Any() Then
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Maps one party row onto a MarriagePartiesValidator, stores the validated party and returns
    ''' the new record ID, or 0 if any step throws.
    ''' </summary>
    Public Function ProcessMarriageParties(ByVal dr As OdbcDataReader,
                          ByVal conDest As Data.SqlClient.SqlConnection, ByVal count As Integer,
                          ByVal total As Integer, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog),
                          ByVal licenseId As Integer?, ByVal type As MarriagePartiesValidator.Type) As Integer
        Dim docNumToLog As String = String.Empty
        ' docID and docNumToLog are never set from the row, so an exception log from this method
        ' carries 0 and an empty document number.
        Dim docID As Integer = 0
        Dim validator As MarriagePartiesValidator = New MarriagePartiesValidator
        Dim prepLog As ConversionLog = New ConversionLog() With {
              .ConversionSection = ConversionSections.Marriage.ToString
        }

        Try

            Dim hasFelonyConviction As Boolean
            Dim isFirstMarriage As Boolean
            Dim otherNotMarried As Boolean
            Dim voluntaryContribution As Boolean
            Dim eitherMarried As Boolean
            Dim relatedToApplicant As Boolean
            Dim delinquentSupport As Boolean
            Dim divorcedLast30 As Boolean
            Dim ch_divorcedLast30 As String
            Dim ch_delinquentSupport As String
            Dim ch_relatedToApplicant As String
            Dim ch_eitherMarried As String
            Dim ch_voluntaryContribution As String
            Dim ch_otherNotMarried As String
            Dim ch_isFirstMarriage As String
            Dim ch_hasFelonyConviction As String

            validator.setLicenseID(licenseId)
            validator.setType(type)

            validator.setFirstName(GetDataField(dr, ""), True, logs, prepLog)
            validator.setMiddleName(GetDataField(dr, ""), True, logs, prepLog)
            validator.setLastName(GetDataField(dr, ""), True, logs, prepLog)
            validator.setSuffix(GetDataField(dr, ""), True, logs, prepLog)
            validator.setAltFirstName(GetDataField(dr, ""), True, logs, prepLog)
            validator.setAltMiddleName(GetDataField(dr, ""), True, logs, prepLog)
            validator.setAltLastName(GetDataField(dr, ""), True, logs, prepLog)
            validator.setSSN(GetDataField(dr, ""), True, logs, prepLog)
            validator.setBirthName(GetDataField(dr, ""), True, logs, prepLog)
            validator.setMaidenName(GetDataField(dr, ""), True, logs, prepLog)
            validator.setPOB(GetDataField(dr, ""), True, logs, prepLog)
            validator.setBirthplace(GetDataField(dr, ""), True, logs, prepLog)
            validator.setStreet(GetDataField(dr, ""), True, logs, prepLog)
            validator.setCity(GetDataField(dr, ""), True, logs, prepLog)
            ' Unlike the other text setters, setState also takes the destination connection.
            validator.setState(GetDataField(dr, ""), conDest, True, logs, prepLog)
            validator.setZip(GetDataField(dr, ""), True, logs, prepLog)
            validator.setResidenceCounty(GetDataField(dr, ""), True, logs, prepLog)
            validator.setPrevMarriageLocation(GetDataField(dr, ""), True, logs, prepLog)
            validator.setApproximateEndDate(GetDataField(dr, ""), True, logs, prepLog)
            validator.setFelonyLocation(GetDataField(dr, ""), True, logs, prepLog)
            validator.setCourtType(GetDataField(dr, ""), True, logs, prepLog)
            validator.setProofDescription(GetDataField(dr, ""), True, logs, prepLog)
            validator.setBirthCounty(GetDataField(dr, ""), True, logs, prepLog)
            validator.setBirthCity(GetDataField(dr, ""), True, logs, prepLog)
            validator.setTelephoneNumber(GetDataField(dr, ""), True, logs, prepLog)
            validator.setEmailAddress(GetDataField(dr, ""), True, logs, prepLog)
            validator.setPreviousPartner(GetDataField(dr, ""), True, logs, prepLog)
            ' Empty or non-numeric text gives 0.
            validator.setProofTypeID(getDataFieldAsInteger(dr, ""))
            validator.setRaceID(getDataFieldAsInteger(dr, ""))
            validator.setEndReasonID(getDataFieldAsInteger(dr, ""))
            validator.setMarriageCount(getDataFieldAsInteger(dr, ""))
            validator.setCollege(getDataFieldAsInteger(dr, ""))
            validator.setEducation(getDataFieldAsInteger(dr, ""))
            validator.setGender(GetDataField(dr, ""), True, logs, prepLog)
            validator.setProofAge(GetDataField(dr, ""), True, logs, prepLog)
            validator.setClassification(GetDataField(dr, ""), True, logs, prepLog)
            ' The setters read the date text; an empty or unreadable date is left empty.
            validator.setDOB(GetDataField(dr, ""))
            validator.setDateEnded(GetDataField(dr, ""))

            ' Each yes/no column is cleaned and then set True only when it equals exactly "Y",
            ' "Yes", "T" or "True"; any other text, including "N", "1" or an empty field, gives
            ' False.
            ch_hasFelonyConviction = cleanText(GetDataField(dr, ""), logs, prepLog)
            ' Or does not short-circuit, so all four comparisons run; the result is the same as
            ' with OrElse.
            hasFelonyConviction = ch_hasFelonyConviction = "Y" Or ch_hasFelonyConviction = "Yes" Or
                                  ch_hasFelonyConviction = "T" Or ch_hasFelonyConviction = "True"

            ' setHasFelonyConviction takes only the flag, while the other seven flags also take
            ' the logging arguments.
            validator.setHasFelonyConviction(hasFelonyConviction)

            ch_isFirstMarriage = cleanText(GetDataField(dr, ""), logs, prepLog)
            isFirstMarriage = ch_isFirstMarriage = "Y" Or ch_isFirstMarriage = "Yes" Or
                                  ch_isFirstMarriage = "T" Or ch_isFirstMarriage = "True"

            validator.setIsFirstMarriage(isFirstMarriage, True, logs, prepLog)

            ch_otherNotMarried = cleanText(GetDataField(dr, ""), logs, prepLog)
            otherNotMarried = ch_otherNotMarried = "Y" Or ch_otherNotMarried = "Yes" Or
                                  ch_otherNotMarried = "T" Or ch_otherNotMarried = "True"

            validator.setOtherNotMarried(otherNotMarried, True, logs, prepLog)

            ch_voluntaryContribution = cleanText(GetDataField(dr, ""), logs, prepLog)
            voluntaryContribution = ch_voluntaryContribution = "Y" Or ch_voluntaryContribution = "Yes" Or
                                  ch_voluntaryContribution = "T" Or ch_voluntaryContribution = "True"

            validator.setVoluntaryContribution(voluntaryContribution, True, logs, prepLog)

            ch_eitherMarried = cleanText(GetDataField(dr, ""), logs, prepLog)
            eitherMarried = ch_eitherMarried = "Y" Or ch_eitherMarried = "Yes" Or
                                  ch_eitherMarried = "T" Or ch_eitherMarried = "True"

            validator.setEitherMarried(eitherMarried, True, logs, prepLog)

            ch_relatedToApplicant = cleanText(GetDataField(dr, ""), logs, prepLog)
            relatedToApplicant = ch_relatedToApplicant = "Y" Or ch_relatedToApplicant = "Yes" Or
                                  ch_relatedToApplicant = "T" Or ch_relatedToApplicant = "True"

            validator.setRelatedToApplicant(relatedToApplicant, True, logs, prepLog)

            ch_delinquentSupport = cleanText(GetDataField(dr, ""), logs, prepLog)
            delinquentSupport = ch_delinquentSupport = "Y" Or ch_delinquentSupport = "Yes" Or
                                  ch_delinquentSupport = "T" Or ch_delinquentSupport = "True"

            validator.setDelinquentSupport(delinquentSupport, True, logs, prepLog)

            ch_divorcedLast30 = cleanText(GetDataField(dr, ""), logs, prepLog)
            divorcedLast30 = ch_divorcedLast30 = "Y" Or ch_divorcedLast30 = "Yes" Or
                                  ch_divorcedLast30 = "T" Or ch_divorcedLast30 = "True"

            validator.setDivorcedLast30(divorcedLast30, True, logs, prepLog)

            ' Validate builds the domain record from the values set above, so every setter must
            ' run before it.
            Dim party As ConversionStorage.Domain.MarriageParty = validator.Validate()

            ' The single party is wrapped in a one-item list because the store call takes a
            ' collection.
            ConversionStorage.DataController.MarriageParty.StoreMarriageParties(New List(Of ConversionStorage.Domain.MarriageParty) From {party})

            ' Looked up by table name on the destination connection after the store; the caller
            ' uses this value as the parents' party ID and skips the parents when it is 0.
            Dim partyID As Integer = GetNewRecordID(conDest, "MarriageParties")

            ' Returning here skips the log flush below, so logs added during a successful row stay
            ' in the shared list until the caller writes them.
            Return partyID

        Catch ex As Exception
            Dim conversionLog As ConversionLog = New ConversionLog() With {
                .DocID = docID,
                .DocNumber = docNumToLog,
                .OriginalValue = String.Empty,
                .NewValue = String.Empty,
                .Exception = ex.Message,
                .InnerException = String.Empty,
                .Comment = "Exception occurred writing party record",
                .ConversionSection = ConversionSections.Parties.ToString(),
                .Type = EventType.Exception.ToString()
            }
            logs.Add(conversionLog)
        End Try

        ' Reached only after an exception, because the success path has already returned.
        If logs.Any() Then
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

        ' 0 tells the caller the party was not stored, so no parents are written for it.
        Return 0

    End Function

    ''' <summary>
    ''' Builds a mother record and a father record from the same source row as the party, ties both
    ''' to partyID, and stores them together in one call.
    ''' </summary>
    Public Sub ProcessMarriagePartiesParents(ByVal dr As OdbcDataReader,
                          ByVal conDest As Data.SqlClient.SqlConnection, ByVal count As Integer,
                          ByVal total As Integer, ByVal logs As List(Of ConversionStorage.Domain.ConversionLog),
                          ByVal partyID As Integer)
        Dim docNumToLog As String = String.Empty
        Dim docID As Integer = 0
        Dim prepLog As ConversionLog = New ConversionLog() With {
               .ConversionSection = ConversionSections.Marriage.ToString
        }
        ' Both parents are collected here and stored only at the end, so an exception while
        ' building either one stores neither.
        Dim appParentCollection As List(Of ConversionStorage.Domain.MarriagePartyParent) = New List(Of ConversionStorage.Domain.MarriagePartyParent)

        Try

            Dim motherValidator As MarriagePartyParentsValidator = New MarriagePartyParentsValidator

            motherValidator.setPartyID(partyID)
            motherValidator.setType(MarriagePartyParentsValidator.Type.Mother)
            motherValidator.setFullName(GetDataField(dr, ""), True, logs, prepLog)
            motherValidator.setFirstName(GetDataField(dr, ""), True, logs, prepLog)
            motherValidator.setMiddleName(GetDataField(dr, ""), True, logs, prepLog)
            motherValidator.setLastName(GetDataField(dr, ""), True, logs, prepLog)
            motherValidator.setMaidenName(GetDataField(dr, ""), True, logs, prepLog)
            ' setPOB takes the destination connection and, unlike the other text setters, no True
            ' flag.
            motherValidator.setPOB(GetDataField(dr, ""), conDest, logs, prepLog)
            motherValidator.setLocation(GetDataField(dr, ""), True, logs, prepLog)
            motherValidator.setAddress(GetDataField(dr, ""), True, logs, prepLog)
            motherValidator.setCity(GetDataField(dr, ""), True, logs, prepLog)
            motherValidator.setState(GetDataField(dr, ""), conDest, True, logs, prepLog)
            motherValidator.setZip(GetDataField(dr, ""), True, logs, prepLog)

            Dim marriageMotherParent As ConversionStorage.Domain.MarriagePartyParent = motherValidator.Validate()

            appParentCollection.Add(marriageMotherParent)

            ' A fresh validator is used for the father so that no value set for the mother carries
            ' over.
            Dim fatherValidator As MarriagePartyParentsValidator = New MarriagePartyParentsValidator

            fatherValidator.setPartyID(partyID)
            fatherValidator.setType(MarriagePartyParentsValidator.Type.Father)
            fatherValidator.setFullName(GetDataField(dr, ""), True, logs, prepLog)
            fatherValidator.setFirstName(GetDataField(dr, ""), True, logs, prepLog)
            fatherValidator.setMiddleName(GetDataField(dr, ""), True, logs, prepLog)
            fatherValidator.setLastName(GetDataField(dr, ""), True, logs, prepLog)
            fatherValidator.setMaidenName(GetDataField(dr, ""), True, logs, prepLog)
            fatherValidator.setPOB(GetDataField(dr, ""), conDest, logs, prepLog)
            fatherValidator.setLocation(GetDataField(dr, ""), True, logs, prepLog)
            fatherValidator.setAddress(GetDataField(dr, ""), True, logs, prepLog)
            fatherValidator.setCity(GetDataField(dr, ""), True, logs, prepLog)
            fatherValidator.setState(GetDataField(dr, ""), conDest, True, logs, prepLog)
            fatherValidator.setZip(GetDataField(dr, ""), True, logs, prepLog)

            Dim marriageFatherParent As ConversionStorage.Domain.MarriagePartyParent = fatherValidator.Validate()

            appParentCollection.Add(marriageFatherParent)

            ConversionStorage.DataController.MarriagePartyParent.StoreMarriagePartyParents(appParentCollection)

        Catch ex As Exception
            Dim conversionLog As ConversionLog = New ConversionLog() With {
                .DocID = docID,
                .DocNumber = docNumToLog,
                .OriginalValue = String.Empty,
                .NewValue = String.Empty,
                .Exception = ex.Message,
                .InnerException = String.Empty,
                .Comment = "Exception occurred writing party parent record",
                .ConversionSection = ConversionSections.Parties.ToString(),
                .Type = EventType.Exception.ToString()
            }
            logs.Add(conversionLog)
        End Try

        ' Runs after success or failure, so logs from cleaning the parent fields are written and
        ' the shared list is emptied before the next party.
        If logs.Any() Then
            ConversionLogProvider.StoreConversionLogs(logs)
            logs.Clear()
        End If

    End Sub

    ''' <summary>
    ''' Reads conversion settings from the main form, selects source documents of the two listed
    ''' types and passes each to ProcessImages in acquire-date order; cmdDest and prepLogs are
    ''' shared by all those calls.
    ''' </summary>
    Public Sub ConvertImages(conSrc As OleDbConnection, conDest As SqlConnection)
        Dim cmdSrc As New OleDbCommand
        Dim cmdDest As New SqlCommand
        ' Move when radMove is checked, otherwise CopySkip when radCopySkip is checked, otherwise
        ' CopyOverwrite, so with neither box checked the run overwrites.
        Dim copyOrMove As CopyOrMoveImage

        cmdSrc.Connection = conSrc
        cmdDest.Connection = conDest

        ' mWarning is reset at the start of each run so that a warning from an earlier run does
        ' not carry into this one.
        mWarning = False

        '***** GET SAVE PATH *****
        Dim savePath As String = frmMain.txtSrcImages.Text & String.Empty
        ' The & String.Empty above turns Nothing into "". A separator is added only to a non-empty
        ' path that lacks one: "D:\Scans" becomes "D:\Scans\", while "" and "D:\Scans\" stay as
        ' they are.
        Dim bNeedsSep As Boolean = Not (String.IsNullOrEmpty(savePath) OrElse savePath.EndsWith("\"))
        If bNeedsSep Then savePath &= "\"

        '***** GET COPY OR MOVE *****
        If frmMain.radMove.Checked Then
            copyOrMove = CopyOrMoveImage.Move
        Else
            If frmMain.radCopySkip.Checked Then
                copyOrMove = CopyOrMoveImage.CopySkip
            Else
                copyOrMove = CopyOrMoveImage.CopyOverwrite
            End If
        End If

        '***** GET IMAGE PATH *****
        Dim strSQL As String = "SELECT OptionValue FROM Options" & _
                               " WHERE OptionKey = 'resource_path'"
        cmdDest.CommandText = strSQL
        ' ExecuteScalar returns the first column of the first row, and & treats a missing row
        ' (Nothing) as "", giving "\Images\". A stored value of "C:\Res" gives "C:\Res\Images\".
        Dim imgPath As String = cmdDest.ExecuteScalar() & "\Images\"

        '***** ONLY PROCESS FILES >= DATE *****
        Dim strCriteria As String = ""
        ' An empty date box means no date filter is added.
        Dim strDate As String = frmMain.txtDate.Text

        Dim JoinString As String = ""
        If frmMain.chkRedact.Checked Then
            ' When the redaction box is checked, the inner join keeps only documents that have a
            ' matching row in tblRedaction.
            JoinString = " INNER JOIN tblRedaction on tblDocuments.Indexid = tblRedaction.Indexid "
        End If

        If Not String.IsNullOrEmpty(strDate) Then
            ' The comparison is strictly later than the entered value, so a document acquired at
            ' exactly that moment is skipped. The text is passed as entered and bound to ? by
            ' position.
            strCriteria = " AND AcquireDate > ? "
            cmdSrc.Parameters.AddWithValue("@AcquireDate", strDate)
        End If

        '***** BUILD DB COMMAND STATEMENT *****
        strSQL = "SELECT tblDocuments.*, ImageFolder FROM tblDocuments INNER JOIN tblDocType ON tblDocuments.DocTypeID = tblDocType.DocTypeID " & JoinString & " WHERE tblDocuments.DocTypeID IN('RODDOCS','RODSVQ') " & strCriteria & " ORDER BY AcquireDate"

        cmdSrc.CommandText = strSQL
        Dim da As OleDbDataAdapter = New OleDbDataAdapter
        Dim dt As DataTable = New DataTable
        Dim prepLogs As List(Of ConversionLog) = New List(Of ConversionLog)
        da.SelectCommand = cmdSrc
        ' As in the marriage code, the fill only supplies the total count; the reader runs the
        ' same command and parameters again.
        da.Fill(dt)

        Dim imgCount As Integer = dt.Rows.Count
        Dim imgCounter As Integer = 0

        '***** GET FIRST ROW *****
        Dim dr As OleDbDataReader = cmdSrc.ExecuteReader

        ' imgCounter is 1 for the first row, so ProcessImages sees, for example, 1 of 250 through
        ' 250 of 250.
        While dr.Read
            imgCounter += 1
            ProcessImages(dr, conSrc, conDest, cmdDest, savePath, imgPath, copyOrMove, imgCounter, imgCount, prepLogs)
        End While

        dr.Close()
        cmdSrc.Dispose()
        cmdDest.Dispose()


    End Sub

End Module
