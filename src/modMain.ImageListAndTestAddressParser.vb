' Places a list of image files from a source folder into a destination folder, and records each
' placed image in the database. The file can be moved, copied without replacing an existing
' target, or copied over the target. The database step is skipped when a row for the same DocID
' and page pair already exists, and the document's page count is refreshed after each new row.
' TestAddressParser sends a fixed set of address strings through AddressParser.ParseAddress and
' returns a report with one line per case. Each case function sets its input and expected fields
' and passes them to one of the two comparison helpers, which turn the outcome into text.
Imports WelvoVio.AddressParser
Imports System.Data.SqlClient
Imports ConversionStorage
Imports System.IO

Partial Module modMain
    

    ''' <summary>
    ''' The source path is built as src &amp; FileName with no separator added, so src must end with
    ''' a backslash. The target is dest + "\" + FileName, so dest should not end with one. For
    ''' example, src "C:\in\", dest "D:\out" and FileName "a.tif" give "C:\in\a.tif" and
    ''' "D:\out\a.tif". The image keeps its file name in the destination.
    ''' </summary>
    Sub SetAndMoveImages(ByVal images As List(Of Domain.Image), ByVal src As String, ByVal dest As String, ByVal con As SqlClient.SqlConnection, ByVal cpymv As GlobalMethods.CopyOrMoveImage)

        For Each im In images
            Dim currentimage = im.FileName
            Dim docid As Integer = im.DocID
            Dim page As Integer = im.PageNumber
            ' newname is the same value as currentimage. It is used for the target path and for
            ' log messages, while currentimage is used for the source path.
            Dim newname As String = im.FileName

            ' does the destionation folder exist?
            Dim docfolder As String = dest
            ' The check runs for every image, but only the first pass can create the folder.
            ' CreateDirectory also creates any missing parent folders.
            If Not Directory.Exists(docfolder) Then
                Directory.CreateDirectory(docfolder)
            End If

            ' An image whose source file is missing is skipped with no log entry and no database
            ' step, so it leaves no trace in the log.
            If File.Exists(src & currentimage) Then

                ' File.Move throws if the target file exists; that is logged and the loop
                ' continues. Any other failure places no file: it is logged with its cause and the
                ' image is not stored.
                If cpymv = GlobalMethods.CopyOrMoveImage.Move Then
                    Try
                        ' After a successful move the source file is gone. Running the same list
                        ' again therefore finds no source file, and the image is skipped entirely
                        ' at the File.Exists check above.
                        File.Move(src & currentimage, docfolder + "\" + newname)
                    Catch ex As Exception
                        If Not File.Exists(docfolder + "\" + newname) Then
                            frmMain.WriteLogEntry(newname & " image file not placed: " & ex.Message)
                            Continue For
                        End If
                        ' Once this is logged, control leaves the Try block and goes on to the
                        ' database step, because the file at the target counts as placed.
                        frmMain.WriteLogEntry(newname & " image file already exists")
                    End Try
                ElseIf cpymv = GlobalMethods.CopyOrMoveImage.CopySkip Then
                    Try
                        ' With overwrite set to False, an existing target is left untouched and
                        ' File.Copy throws. The source file stays in place in both cases, so a
                        ' rerun processes this image again.
                        File.Copy(src & currentimage, docfolder + "\" + newname, False)
                    Catch ex As Exception
                        ' This is the same target check as in the move branch, so an image that
                        ' was placed by an earlier run is still passed to the database step.
                        If Not File.Exists(docfolder + "\" + newname) Then
                            frmMain.WriteLogEntry(newname & " image file not placed: " & ex.Message)
                            Continue For
                        End If
                        frmMain.WriteLogEntry(newname & " image file already exists")
                    End Try
                Else
                    ' This branch handles every CopyOrMoveImage value other than Move and
                    ' CopySkip, and copies over any existing target.
                    If File.Exists(docfolder + "\" + newname) Then
                        Try
                            ' If the overwrite fails, the catch only writes the "Overwriting file"
                            ' message. The loop then goes on to the database step with the file
                            ' that was already at the target.
                            File.Copy(src & currentimage, docfolder + "\" + newname, True)
                        Catch ex As Exception
                            frmMain.WriteLogEntry("Overwriting file " & newname)
                        End Try
                    Else
                        ' This copy has no Try block, so any exception here leaves
                        ' SetAndMoveImages. Images later in the list are then not processed.
                        File.Copy(src & currentimage, docfolder + "\" + newname, True)
                    End If
                End If


                ' The database step runs whenever the source file existed and a file is at the
                ' target, even one that was there already. The same DocID and page pair is stored
                ' only once, so a second image with that pair is placed on disk but not stored.
                If Not GlobalMethods.ImageExists(con, docid, page) Then
                    ' StoreImage receives the whole image object, while the existence check above
                    ' uses only its DocID and page number.
                    DataController.Images.StoreImage(im)
                    ' The page count is read back with GetDocPages and written with UpdateDocPages
                    ' right after each new row. It is therefore recalculated once for each newly
                    ' stored image, not once per call.
                    GlobalMethods.UpdateDocPages(con, docid, GlobalMethods.GetDocPages(con, docid))
                End If
            End If

        Next
    End Sub

End Module

    ''' <summary>
    ''' Holds shared test cases for AddressParser.ParseAddress. No instance is needed, and the cases
    ''' run only when RunTests is called.
    ''' </summary>
    Public Class TestAddressParser
    ''' <summary>
    ''' The result string starts with "TestAddressParser:" and adds one line per case in the form "
    ''' - Name: result". The result is "Passed!", a mismatch message, or "Exception: " plus the
    ''' message. The helpers catch exceptions, so one failing case does not stop the cases after it.
    ''' </summary>
    Public Shared Function RunTests() As String
        Dim sResult As String = "TestAddressParser:"
        sResult &= Environment.NewLine & " - TestSimple2FieldAddress: " & TestSimple2FieldAddress()
        sResult &= Environment.NewLine & " - TestSimple2FieldAddressWithName: " & TestSimple2FieldAddressWithName()

        sResult &= Environment.NewLine & " - TestSimpleCityStateZip: " & TestSimpleCityStateZip()
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_FullState: " & TestSimpleCityStateZip_FullState()
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_2WordState: " & TestSimpleCityStateZip_2WordState()

        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_2WordState_9DigitZip: " & TestSimpleCityStateZip_2WordState_9DigitZip()
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_FullState_9DigitZip: " & TestSimpleCityStateZip_FullState_9DigitZip()
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_9DigitZip: " & TestSimpleCityStateZip_9DigitZip()

        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_2WordCity_FullState: " & TestSimpleCityStateZip_2WordCity_FullState()
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_2WordCity: " & TestSimpleCityStateZip_2WordCity()
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_2WordCity_2WordState: " & TestSimpleCityStateZip_2WordCity_2WordState()

        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_2WordCity_2WordState_9DigitZip: " & TestSimpleCityStateZip_2WordCity_2WordState_9DigitZip()
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_2WordCity_FullState_9DigitZip: " & TestSimpleCityStateZip_2WordCity_FullState_9DigitZip()
        ' The label repeats the function name exactly as written, so search the report for this
        ' text to find the case.
        sResult &= Environment.NewLine & " - TestSimpleCityStateZi_2WordCityp_9DigitZip: " & TestSimpleCityStateZi_2WordCityp_9DigitZip()

        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_FullState_NoComma: " & TestSimpleCityStateZip_FullState_NoComma()
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_NoComma: " & TestSimpleCityStateZip_NoComma()
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_2WordState_NoComma: " & TestSimpleCityStateZip_2WordState_NoComma()

        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_2WordState_9DigitZip_NoComma: " & TestSimpleCityStateZip_2WordState_9DigitZip_NoComma()
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_FullState_9DigitZip_NoComma: " & TestSimpleCityStateZip_FullState_9DigitZip_NoComma()
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_9DigitZip_NoComma: " & TestSimpleCityStateZip_9DigitZip_NoComma()

        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_2WordCity_FullState_NoComma: " & TestSimpleCityStateZip_2WordCity_FullState_NoComma()
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_2WordCity_NoComma: " & TestSimpleCityStateZip_2WordCity_NoComma()
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_2WordCity_2WordState_NoComma: " & TestSimpleCityStateZip_2WordCity_2WordState_NoComma()

        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_2WordCity_2WordState_9DigitZip_NoComma: " & TestSimpleCityStateZip_2WordCity_2WordState_9DigitZip_NoComma()
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_2WordCity_FullState_9DigitZip_NoComma: " & TestSimpleCityStateZip_2WordCity_FullState_9DigitZip_NoComma()
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_2WordCity_9DigitZip_NoComma: " & TestSimpleCityStateZip_2WordCity_9DigitZip_NoComma()

        ' Some specific bugs:
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_NoCity: " & TestSimpleCityStateZip_NoCity()
        ' This is the last case, and the report ends with its line and no trailing newline.
        sResult &= Environment.NewLine & " - TestSimpleCityStateZip_SameCityAndState: " & TestSimpleCityStateZip_SameCityAndState()

        Return sResult
    End Function

    ''' <summary>
    ''' City and state are split across two fields here, and Address is expected to be empty. The
    ''' parser must read "Denver" alone as the city, not as a street line.
    ''' </summary>
    Private Shared Function TestSimple2FieldAddress() As String
        Dim sInput1 As String = "Denver"
        Dim sInput2 As String = "Colorado 80401"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Denver"
        Dim sExpectedState As String = "Colorado"
        Dim sExpectedZip As String = "80401"
        Return Test2InputFields(sInput1, sInput2, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    ''' <summary>
    ''' The street line in the first field is expected back unchanged as Address. The second field
    ''' is split into city, state and ZIP.
    ''' </summary>
    Private Shared Function TestSimple2FieldAddressWithName() As String
        Dim sInput1 As String = "12345 Harbor Point Drive"
        Dim sInput2 As String = "Denver, Colorado 80401"
        Dim sExpectedAddress As String = "12345 Harbor Point Drive"
        Dim sExpectedCity As String = "Denver"
        Dim sExpectedState As String = "Colorado"
        Dim sExpectedZip As String = "80401"
        Return Test2InputFields(sInput1, sInput2, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function

    ''' <summary>
    ''' Single-field cases pass the whole line as the first argument, and Address is always expected
    ''' to be empty. This one uses the two-letter state "CO".
    ''' </summary>
    Private Shared Function TestSimpleCityStateZip() As String
        Dim sInput As String = "Denver, CO 80401"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Denver"
        Dim sExpectedState As String = "CO"
        Dim sExpectedZip As String = "80401"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function

    ''' <summary>
    ''' This is the same as the case above, with the state written out in full.
    ''' </summary>
    Private Shared Function TestSimpleCityStateZip_FullState() As String
        Dim sInput As String = "Denver, Colorado 80401"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Denver"
        Dim sExpectedState As String = "Colorado"
        Dim sExpectedZip As String = "80401"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function

    ''' <summary>
    ''' The two words "New Mexico" must stay together as the state. The ZIP "80401" does not match
    ''' that state, so these cases check only how the text is split, not whether the parts fit
    ''' together.
    ''' </summary>
    Private Shared Function TestSimpleCityStateZip_2WordState() As String
        Dim sInput As String = "Denver, New Mexico 80401"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Denver"
        Dim sExpectedState As String = "New Mexico"
        Dim sExpectedZip As String = "80401"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function


    ''' <summary>
    ''' A ZIP+4 value is expected back exactly as given, hyphen included: "80401-1234".
    ''' </summary>
    Private Shared Function TestSimpleCityStateZip_2WordState_9DigitZip() As String
        Dim sInput As String = "Denver, New Mexico 80401-1234"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Denver"
        Dim sExpectedState As String = "New Mexico"
        Dim sExpectedZip As String = "80401-1234"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    Private Shared Function TestSimpleCityStateZip_FullState_9DigitZip() As String
        Dim sInput As String = "Denver, Colorado 80401-1234"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Denver"
        Dim sExpectedState As String = "Colorado"
        Dim sExpectedZip As String = "80401-1234"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    Private Shared Function TestSimpleCityStateZip_9DigitZip() As String
        Dim sInput As String = "Denver, CO 80401-1234"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Denver"
        Dim sExpectedState As String = "CO"
        Dim sExpectedZip As String = "80401-1234"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function

    ''' <summary>
    ''' The city before the comma has two words, and both must end up in City.
    ''' </summary>
    Private Shared Function TestSimpleCityStateZip_2WordCity_FullState() As String
        Dim sInput As String = "Grand Junction, Colorado 80401"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Grand Junction"
        Dim sExpectedState As String = "Colorado"
        Dim sExpectedZip As String = "80401"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    Private Shared Function TestSimpleCityStateZip_2WordCity() As String
        Dim sInput As String = "Grand Junction, CO 80401"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Grand Junction"
        Dim sExpectedState As String = "CO"
        Dim sExpectedZip As String = "80401"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    Private Shared Function TestSimpleCityStateZip_2WordCity_2WordState() As String
        Dim sInput As String = "Grand Junction, New Mexico 80401"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Grand Junction"
        Dim sExpectedState As String = "New Mexico"
        Dim sExpectedZip As String = "80401"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    Private Shared Function TestSimpleCityStateZip_2WordCity_2WordState_9DigitZip() As String
        Dim sInput As String = "Grand Junction, New Mexico 80401-1234"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Grand Junction"
        Dim sExpectedState As String = "New Mexico"
        Dim sExpectedZip As String = "80401-1234"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    Private Shared Function TestSimpleCityStateZip_2WordCity_FullState_9DigitZip() As String
        Dim sInput As String = "Grand Junction, Colorado 80401-1234"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Grand Junction"
        Dim sExpectedState As String = "Colorado"
        Dim sExpectedZip As String = "80401-1234"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    ''' <summary>
    ''' This covers a two-word city with a two-letter state and a ZIP+4, despite the function's
    ''' spelling.
    ''' </summary>
    Private Shared Function TestSimpleCityStateZi_2WordCityp_9DigitZip() As String
        Dim sInput As String = "Grand Junction, CO 80401-1234"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Grand Junction"
        Dim sExpectedState As String = "CO"
        Dim sExpectedZip As String = "80401-1234"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function

    ' No comma after city
    Private Shared Function TestSimpleCityStateZip_FullState_NoComma() As String
        ' With no comma, nothing but the words themselves marks where the city ends and the state
        ' begins. "Denver Colorado 80401" must still split into "Denver", "Colorado" and "80401".
        Dim sInput As String = "Denver Colorado 80401"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Denver"
        Dim sExpectedState As String = "Colorado"
        Dim sExpectedZip As String = "80401"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    Private Shared Function TestSimpleCityStateZip_NoComma() As String
        Dim sInput As String = "Denver CO 80401"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Denver"
        Dim sExpectedState As String = "CO"
        Dim sExpectedZip As String = "80401"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    Private Shared Function TestSimpleCityStateZip_2WordState_NoComma() As String
        Dim sInput As String = "Denver New Mexico 80401"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Denver"
        Dim sExpectedState As String = "New Mexico"
        Dim sExpectedZip As String = "80401"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function


    ''' <summary>
    ''' This combines the missing comma, a two-word state and a ZIP+4. The parser must take "New
    ''' Mexico 80401-1234" off the end and leave "Denver".
    ''' </summary>
    Private Shared Function TestSimpleCityStateZip_2WordState_9DigitZip_NoComma() As String
        Dim sInput As String = "Denver New Mexico 80401-1234"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Denver"
        Dim sExpectedState As String = "New Mexico"
        Dim sExpectedZip As String = "80401-1234"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    Private Shared Function TestSimpleCityStateZip_FullState_9DigitZip_NoComma() As String
        Dim sInput As String = "Denver Colorado 80401-1234"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Denver"
        Dim sExpectedState As String = "Colorado"
        Dim sExpectedZip As String = "80401-1234"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    Private Shared Function TestSimpleCityStateZip_9DigitZip_NoComma() As String
        Dim sInput As String = "Denver CO 80401-1234"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Denver"
        Dim sExpectedState As String = "CO"
        Dim sExpectedZip As String = "80401-1234"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function

    ''' <summary>
    ''' The no-comma two-word city cases need the four words before the ZIP split two and two.
    ''' Nothing in the text marks where the city ends.
    ''' </summary>
    Private Shared Function TestSimpleCityStateZip_2WordCity_FullState_NoComma() As String
        Dim sInput As String = "Grand Junction Colorado 80401"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Grand Junction"
        Dim sExpectedState As String = "Colorado"
        Dim sExpectedZip As String = "80401"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    Private Shared Function TestSimpleCityStateZip_2WordCity_NoComma() As String
        Dim sInput As String = "Grand Junction CO 80401"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Grand Junction"
        Dim sExpectedState As String = "CO"
        Dim sExpectedZip As String = "80401"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    ''' <summary>
    ''' Here all four words before the ZIP are capitalized place-name words. The split must come out
    ''' as "Grand Junction" and "New Mexico".
    ''' </summary>
    Private Shared Function TestSimpleCityStateZip_2WordCity_2WordState_NoComma() As String
        Dim sInput As String = "Grand Junction New Mexico 80401"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Grand Junction"
        Dim sExpectedState As String = "New Mexico"
        Dim sExpectedZip As String = "80401"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    Private Shared Function TestSimpleCityStateZip_2WordCity_2WordState_9DigitZip_NoComma() As String
        Dim sInput As String = "Grand Junction New Mexico 80401-1234"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Grand Junction"
        Dim sExpectedState As String = "New Mexico"
        Dim sExpectedZip As String = "80401-1234"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    Private Shared Function TestSimpleCityStateZip_2WordCity_FullState_9DigitZip_NoComma() As String
        Dim sInput As String = "Grand Junction Colorado 80401-1234"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Grand Junction"
        Dim sExpectedState As String = "Colorado"
        Dim sExpectedZip As String = "80401-1234"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    Private Shared Function TestSimpleCityStateZip_2WordCity_9DigitZip_NoComma() As String
        Dim sInput As String = "Grand Junction CO 80401-1234"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "Grand Junction"
        Dim sExpectedState As String = "CO"
        Dim sExpectedZip As String = "80401-1234"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function

    ''' <summary>
    ''' The input has no city, and a comma separates the state from the ZIP. City is expected to be
    ''' "", and a returned Nothing also passes, because VB's string "=" treats Nothing and "" as
    ''' equal.
    ''' </summary>
    Private Shared Function TestSimpleCityStateZip_NoCity() As String
        Dim sInput As String = "Colorado, 80401"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = ""
        Dim sExpectedState As String = "Colorado"
        Dim sExpectedZip As String = "80401"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function
    ''' <summary>
    ''' The city and state are the same text, and each must appear in its own field, not be merged
    ''' or dropped.
    ''' </summary>
    Private Shared Function TestSimpleCityStateZip_SameCityAndState() As String
        Dim sInput As String = "New York, New York 80401"
        Dim sExpectedAddress As String = ""
        Dim sExpectedCity As String = "New York"
        Dim sExpectedState As String = "New York"
        Dim sExpectedZip As String = "80401"
        Return TestInputField(sInput, sExpectedAddress, sExpectedCity, sExpectedState, sExpectedZip)
    End Function


    ''' <summary>
    ''' The single line is passed as the first argument, and the other three arguments are Nothing.
    ''' Each of the four returned fields is compared with "=". Because VB's string "=" treats
    ''' Nothing as equal to "", an expected empty field also accepts Nothing.
    ''' </summary>
    Private Shared Function TestInputField(ByVal inputField As String, ByVal expectedAddress As String, ByVal expectedCity As String, ByVal expectedState As String, ByVal expectedZip As String) As String
        Dim parsedAddress As AddressParser.Address
        Try
            parsedAddress = AddressParser.ParseAddress(inputField, Nothing, Nothing, Nothing)
            ' All four fields must match for the case to pass. If any field differs, control falls
            ' through to the message after the Try block.
            If parsedAddress.Address = expectedAddress And parsedAddress.City = expectedCity And parsedAddress.State = expectedState And parsedAddress.Zip = expectedZip Then
                Return "Passed!"
            End If
        Catch ex As Exception
            ' Only the exception message is reported, with no type or stack. If ParseAddress
            ' returns Nothing, reading its fields throws, and that case is reported here too.
            Return "Exception: " & ex.Message
        End Try
        ' This is reached only when ParseAddress returned normally, so parsedAddress is set. For
        ' example, if City came back as "Grand" for "Grand Junction, CO 80401", the message shows
        ' City='Grand Junction' as expected and City='Grand' as actual.
        Return "Expected Address='" & expectedAddress & "', City='" & expectedCity & "', State='" & expectedState & "', Zip='" & expectedZip & "', but actual Address='" & parsedAddress.Address & "', City='" & parsedAddress.City & "', State='" & parsedAddress.State & "', Zip='" & parsedAddress.Zip & "'"
    End Function
    ''' <summary>
    ''' This works the same way as TestInputField, except that the second field is passed as the
    ''' second argument of ParseAddress. The last two arguments are Nothing.
    ''' </summary>
    Private Shared Function Test2InputFields(ByVal inputField1 As String, ByVal inputField2 As String, ByVal expectedAddress As String, ByVal expectedCity As String, ByVal expectedState As String, ByVal expectedZip As String) As String
        Dim parsedAddress As AddressParser.Address
        Try
            parsedAddress = AddressParser.ParseAddress(inputField1, inputField2, Nothing, Nothing)
            If parsedAddress.Address = expectedAddress And parsedAddress.City = expectedCity And parsedAddress.State = expectedState And parsedAddress.Zip = expectedZip Then
                Return "Passed!"
            End If
        Catch ex As Exception
            Return "Exception: " & ex.Message
        End Try
        ' The message uses the same format as in the single-field helper, so results from both
        ' helpers can be read the same way in the report.
        Return "Expected Address='" & expectedAddress & "', City='" & expectedCity & "', State='" & expectedState & "', Zip='" & expectedZip & "', but actual Address='" & parsedAddress.Address & "', City='" & parsedAddress.City & "', State='" & parsedAddress.State & "', Zip='" & parsedAddress.Zip & "'"
    End Function

End Class
