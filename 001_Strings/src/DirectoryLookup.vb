' Checks the semicolon-separated addresses in rich text boxes against the directory and opens the
' dialogs that edit addresses and entries. HighlightNames drives the main path: it first marks
' badly formed pieces in red, then passes each of them to ResolveName, which runs FindAddress and
' either takes a single match or lets the user choose in SearchResultsForm, and writes the
' resulting text back into the box. FindAddress, the array form of TryFindAccount and
' LookupAccountProperty each get a server name from AD_GetServerName, bind with
' AD_BindToDirectoryEntry and build a subtree searcher through AD_SearchComponentDirectory.
' FindAddress hands its result collection to the caller, who must dispose it; the other two
' dispose everything themselves. Exceptions raised in the method bodies are caught where they
' occur, logged through DirectoryHelper.LogWrite and shown in a message box, so callers get a
' False, empty or partial result instead.
Imports System.Collections.ObjectModel
Imports System.DirectoryServices
Imports System.Drawing


''' <summary>
''' Looks up addresses and accounts in the directory.
''' </summary>
''' <remarks></remarks>
Public Class DirectoryLookup

#Region "Declarations"

    Private Const m_Directory As String = "ActiveDirectory"

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Check E-mail address(es) against directory servers.
    ''' </summary>
    ''' <param name="eText">RichTextBox, which contains text with email address(es).</param>
    ''' <returns>"True", if the last address was resolved, or "False" in other case.</returns>
    ''' <remarks></remarks>
    Public Function HighlightNames(ByRef eText As System.Windows.Forms.RichTextBox) As String

        ' Only this flag's final value becomes the result, so the returned text reflects just the
        ' last piece handled by the second loop.
        Dim bAllAddressChecked As Boolean = False
        ' Filled by ResolveName through its ByRef argument for each piece.
        Dim bCurrentAddressCorrectName As Boolean

        Dim sCorrectName As String = String.Empty
        Dim nCounter As Integer
        Dim sAllAddresses As String = String.Empty

        Dim i As Integer


        'Get sender addresses from richedit
        nCounter = 0

        Try


            ' An empty box runs neither loop and the method returns "False".
            If Not String.IsNullOrEmpty(eText.Text) Then
                ' Split keeps empty pieces and surrounding spaces, so "a; b;" gives "a", " b" and
                ' "". Each piece is later located in the text exactly as it stands, spaces
                ' included.
                Dim sAddressArr() As String = eText.Text.Split(New Char() {";"c})

                'Mark invalid addresses
                nCounter = 0

                ' The first pass changes only formatting, never text, so positions found here stay
                ' valid for the rest of this loop.
                For i = 0 To sAddressArr.Length - 1

                    If Not String.IsNullOrEmpty(sAddressArr(i)) Then

                        If Not DirectoryHelper.IsValidEmailFormat(sAddressArr(i)) Then

                            Dim objFont As New Font(Windows.Forms.Control.DefaultFont, FontStyle.Underline)

                            ' Searching from nCounter finds this occurrence rather than an earlier
                            ' identical one: in "x;x" nCounter is 1 after the first piece, so the
                            ' second "x" is found at 2.
                            eText.Select(eText.Text.IndexOf(sAddressArr(i), nCounter), sAddressArr(i).Length)
                            ' Moves the search start to the end of the piece just marked.
                            nCounter = eText.SelectionStart + eText.SelectionLength
                            eText.SelectionColor = Color.Red
                            eText.SelectionFont = objFont

                            objFont.Dispose()

                        Else
                            ' Well-formed pieces keep their formatting, but the search start still
                            ' moves past them so later pieces are found in order.
                            nCounter = eText.Text.IndexOf(sAddressArr(i), nCounter) + sAddressArr(i).Length
                        End If

                    End If

                Next


                ' The second pass may delete or replace text, so it rescans from the start of the
                ' changed text.
                nCounter = 0

                For i = 0 To sAddressArr.Length - 1

                    ' Both values are reset for each piece because ResolveName passes them into
                    ' its dialog as starting values and the branch below depends on them.
                    sAllAddresses = String.Empty
                    bCurrentAddressCorrectName = False

                    ' Only badly formed pieces go to the directory. The piece is trimmed for the
                    ' search, while the untrimmed piece is what gets located in the text.
                    If Not DirectoryHelper.IsValidEmailFormat(sAddressArr(i)) Then
                        ResolveName(sAddressArr(i).Trim(), sAllAddresses, bCurrentAddressCorrectName)
                    Else
                        ' A well-formed piece becomes its own replacement, so it takes the ElseIf
                        ' branch and is rewritten with itself in the normal text colour with
                        ' underline, which clears any red.
                        sAllAddresses = sAddressArr(i)
                        bAllAddressChecked = True

                    End If

                    ' When the dialog returns its flag as True, the piece's text is deleted. The
                    ' separator stays, and nCounter stays at the point of deletion.
                    If bCurrentAddressCorrectName Then

                        eText.Select(eText.Text.IndexOf(sAddressArr(i), nCounter), sAddressArr(i).Length)
                        nCounter = eText.SelectionStart
                        eText.SelectedText = String.Empty

                    ElseIf Not String.IsNullOrEmpty(sAllAddresses) Then

                        Dim objFont As New Font(Windows.Forms.Control.DefaultFont, FontStyle.Underline)
                        eText.Select(eText.Text.IndexOf(sAddressArr(i), nCounter), sAddressArr(i).Length)
                        ' nCounter uses the replacement's length because the text changes at the
                        ' next line. For example, a piece at 5 replaced by 10 characters gives 15,
                        ' the end of the new text.
                        nCounter = eText.SelectionStart + sAllAddresses.Length

                        eText.SelectedText = sAllAddresses

                        ' Reselects the inserted text so that it, and nothing around it, gets the
                        ' colour and underline.
                        eText.SelectionStart = nCounter - sAllAddresses.Length
                        eText.SelectionLength = sAllAddresses.Length
                        eText.SelectionColor = Windows.Forms.SystemColors.WindowText
                        eText.SelectionFont = objFont

                        objFont.Dispose()

                        ' Puts the caret at the end with a regular font, so text typed afterwards
                        ' is not underlined.
                        eText.SelectionStart = eText.Text.Length
                        objFont = New Font(Windows.Forms.Control.DefaultFont, FontStyle.Regular)
                        eText.SelectionFont = objFont
                        objFont.Dispose()

                        bAllAddressChecked = True
                    Else
                        ' A piece that resolves to nothing keeps its text. The result becomes
                        ' False unless a later piece sets it back. An empty last piece, as after a
                        ' trailing ";", reaches this branch on either path, so "a;" returns
                        ' "False".
                        bAllAddressChecked = False
                        nCounter = eText.Text.IndexOf(sAddressArr(i), nCounter) + sAddressArr(i).Length
                    End If

                Next


            End If

        Catch ex As Exception

            ' Pieces after the failing one are left unprocessed; only the message is logged and
            ' shown.
            DirectoryHelper.LogWrite(DirectoryHelper.DirectorySourceCodeError, Err.Number, ex.Message, _
                           StringTable.TextAt24998Len30(), StringTable.TextAt34216Len30())


            MessageBox.Show(ex.Message, DirectoryHelper.PROD_NAME & StringTable.TextAt23448Len12(), MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)
        Finally
            ' Runs even after an exception, so the caller always gets "True" or "False" from CStr,
            ' describing the last piece handled before any failure.
            HighlightNames = CStr(bAllAddressChecked)
        End Try
    End Function

    ''' <summary>
    ''' Check E-mail address against directory servers.
    ''' </summary>
    ''' <param name="sAddress">String, which contains email address.</param>
    ''' <param name="sCorrect">The string, where email address will be replaced by complete info.</param>
    ''' <param name="bCorrectNewAddress">Flag, returned by the selection dialog.</param>
    ''' <returns>True, if the selection dialog was shown, or False - in other case.</returns>
    ''' <remarks></remarks>
    Public Function ResolveName(ByVal sAddress As String, ByRef sCorrect As String, ByRef bCorrectNewAddress As Boolean) As Boolean
        ' Stays Nothing unless the dialog is needed, which lets the Finally block test it.
        Dim objNameForm As SearchResultsForm = Nothing
        Dim objSearchResultCollection As SearchResultCollection = Nothing

        ' The result is True only when the selection dialog was shown.
        ResolveName = False


        Try

            ' An empty address returns False and leaves sCorrect and the flag as passed in; the
            ' Finally block has nothing to release.
            If String.IsNullOrEmpty(sAddress) Then Exit Function

            Dim objSearchResult As SearchResult

            ' FindAddress returns True whenever the search ran, even with no matches. The
            ' collection it hands back is disposed by this method's Finally block.
            If FindAddress(objSearchResultCollection, sAddress) Then


                Select Case objSearchResultCollection.Count

                    ' With no match or several matches, the user picks or types the result in the
                    ' dialog.
                    Case 0, Is > 1
                        objNameForm = New SearchResultsForm

                        ' The dialog starts from the caller's current values, which HighlightNames
                        ' resets to empty and False before each call.
                        objNameForm.eAddress = sCorrect
                        objNameForm.eCorrect = bCorrectNewAddress
                        objNameForm.eResult = objSearchResultCollection

                        objNameForm.Address = sAddress
                        objNameForm.ShowDialog()

                        ' Any close other than Cancel copies the dialog's values back. Cancel
                        ' leaves them as they came in, though the method still returns True.
                        If Not objNameForm.DialogResult = Windows.Forms.DialogResult.Cancel Then
                            sCorrect = objNameForm.eAddress
                            bCorrectNewAddress = objNameForm.eCorrect
                        End If

                        ResolveName = True


                    ' Exactly one match is taken without a dialog, and the method still returns
                    ' False.
                    Case 1

                        For Each objSearchResult In objSearchResultCollection
                            ' Copies the first value of the ReadTextAt20174Of4 property; the loop
                            ' exits after that single result.
                            sCorrect = CStr(objSearchResult.Properties(StringTable.ReadTextAt20174Of4())(0))
                            Exit For
                        Next

                End Select

            Else

                ' When the search could not run, sCorrect is cleared but the flag is left
                ' unchanged.
                sCorrect = String.Empty

            End If


        Catch ex As Exception


            DirectoryHelper.LogWrite(DirectoryHelper.DirectorySourceCodeError, Err.Number, ex.Message, _
                        StringTable.TextAt24998Len30(), StringTable.TextAt32474Len38())


            MessageBox.Show(ex.Message, DirectoryHelper.PROD_NAME & StringTable.TextAt31974Len14(), MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)

        Finally

            ' The form is disposed before the collection it was given, after the dialog has
            ' closed.
            If objNameForm IsNot Nothing Then objNameForm.Dispose()
            objNameForm = Nothing
            If objSearchResultCollection IsNot Nothing Then objSearchResultCollection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Open the entry editor dialog.
    ''' </summary>
    ''' <param name="colEntries">The entries to edit; replaced by the edited entries on OK.</param>
    ''' <returns>True, if the dialog was closed with OK, or False - in other case.</returns>
    ''' <remarks></remarks>
    Public Function ShowEditDialog(ByVal sField1 As String, ByVal sField2 As String, ByVal sField3 As String, _
                                   ByVal sField4 As String, ByVal sField5 As String, ByVal nValue As Long, _
                                   ByRef colEntries As Collection(Of EntryRecord)) As Boolean

        Try

            ' Using disposes the form on both Return paths and when an exception is thrown.
            Using objForm As New EntryEditorForm(sField1, sField2, sField3, sField4, sField5, nValue)
                objForm.Entries = colEntries
                objForm.ShowDialog()

                ' The caller's collection is replaced only on OK. Any other close returns False
                ' and leaves the reference unchanged.
                If objForm.DialogResult = Windows.Forms.DialogResult.OK Then
                    colEntries = objForm.Entries
                    Return True
                End If

                Return False
            End Using

        Catch ex As Exception

            DirectoryHelper.LogWrite(DirectoryHelper.DirectorySourceCodeError, Err.Number, ex.Message, _
                           StringTable.TextAt24998Len30(), StringTable.TextAt26686Len48())

            MessageBox.Show(ex.Message, DirectoryHelper.PROD_NAME & StringTable.TextAt30668Len16(), MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)

            ' Errors are logged and shown, and reported to the caller only as False.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Open the entry editor dialog with additional values.
    ''' </summary>
    ''' <param name="colEntries">The entries to edit; replaced by the edited entries on OK.</param>
    ''' <returns>True, if the dialog was closed with OK, or False - in other case.</returns>
    ''' <remarks></remarks>
    Public Function ShowEditDialog(ByVal sField1 As String, ByVal sField2 As String, ByVal sField3 As String, _
                                   ByVal sField4 As String, ByVal sField5 As String, ByVal nValue As Long, _
                                   ByRef sValue1 As String, ByRef sValue2 As String, ByRef sValue3 As String, _
                                   ByRef colEntries As Collection(Of EntryRecord), _
                                   Optional ByVal sExtra1 As String = Nothing, Optional ByVal sExtra2 As String = Nothing) As Boolean

        Try

            ' The extra values are passed to the form's constructor and are Nothing when omitted.
            Using objForm As New EntryEditorForm(sField1, sField2, sField3, sField4, sField5, sValue1, sValue2, sValue3, nValue, sExtra1, sExtra2)
                objForm.Entries = colEntries
                objForm.ShowDialog()

                ' As in the shorter overload, only OK replaces the caller's collection and returns
                ' True.
                If objForm.DialogResult = Windows.Forms.DialogResult.OK Then
                    colEntries = objForm.Entries
                    Return True
                End If

                Return False
            End Using

        Catch ex As Exception

            DirectoryHelper.LogWrite(DirectoryHelper.DirectorySourceCodeError, Err.Number, ex.Message, _
                           StringTable.TextAt24998Len30(), StringTable.TextAt30434Len60())

            MessageBox.Show(ex.Message, DirectoryHelper.PROD_NAME & StringTable.TextAt29290Len14(), MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)

            ' Errors are logged and shown, and the caller sees only False.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Find an account for a single address on directory servers.
    ''' </summary>
    ''' <param name="sAddress">String, which contains email address.</param>
    ''' <param name="sCorrect">The name found for the address.</param>
    ''' <remarks></remarks>
    Public Function TryFindAccount(ByVal sAddress As String, ByRef sCorrect As String) As Boolean

        Dim bResult As Boolean = False

        Try
            Dim sResults() As String
            ' Wraps the single address in a one-element array so that the array overload does the
            ' search.
            Dim sAddresses(0) As String
            ' Starts as an empty array, not Nothing. It is read only after the search reports
            ' success.
            sResults = New String(-1) {}
            sAddresses(0) = sAddress

            If TryFindAccount(sAddresses, sResults) Then
                sAddress = sAddresses(0)
                ' Several directory entries can match one address; only the first name found is
                ' returned.
                sCorrect = sResults(0)
                bResult = True
            End If

        Catch ex As Exception

            DirectoryHelper.LogWrite(DirectoryHelper.DirectorySourceCodeError, Err.Number, ex.Message, _
                           StringTable.TextAt24998Len30(), StringTable.TextAt19462Len54())

            MessageBox.Show(ex.Message, DirectoryHelper.PROD_NAME & StringTable.TextAt17970Len18(), MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)

            bResult = False
        End Try

        Return bResult

    End Function

    ''' <summary>
    ''' Check E-mail address with names against directory servers.
    ''' </summary>
    ''' <param name="sAddresses">Array with email addresses.</param>
    ''' <param name="sCorrectAddresses">Array with names or email address(es) after found operation.</param>
    ''' <returns>True, address found or False - in other case.</returns>
    ''' <remarks></remarks>
    Public Function TryFindAccount(ByVal sAddresses() As String, ByRef sCorrectAddresses() As String) As Boolean

        Dim objDirectoryEntry As DirectoryEntry = Nothing
        Dim objDirectorySearcher As DirectorySearcher = Nothing
        Dim objSearchResult As SearchResult
        Dim objSearchResultCollection As SearchResultCollection = Nothing

        Dim sCorrectAddress As String = String.Empty
        Dim sCorrectName As String = String.Empty
        Dim sFilter As String = String.Empty
        Dim sSrvPath As String = String.Empty
        ' Stays False unless the search returns at least one entry.
        TryFindAccount = False
        Dim i As Integer


        Try
            ' A Nothing array throws on Length, which ends in the Catch block and returns False.
            If sAddresses.Length > 0 Then
                For i = 0 To sAddresses.GetUpperBound(0)
                    ' Each address is wrapped in ReadTextAt20172Of8 and TextAt3058Len2 and
                    ' appended. For a and b this gives ReadTextAt20172Of8 a TextAt3058Len2
                    ' ReadTextAt20172Of8 b TextAt3058Len2.
                    sFilter = sFilter & StringTable.ReadTextAt20172Of8() & sAddresses(i) & StringTable.TextAt3058Len2()
                Next
                ' The joined clauses are wrapped once more, between TextAt5544Len4 and a closing
                ' TextAt3058Len2.
                sFilter = StringTable.TextAt5544Len4() & sFilter & StringTable.TextAt3058Len2()
            End If

            If Not String.IsNullOrEmpty(sFilter) Then
                sSrvPath = StringTable.TextAt19608Len566() & sFilter & StringTable.FilterEnd()
            Else
                ' An empty array produces no clause, so the search uses DefaultFilter instead.
                sSrvPath = StringTable.DefaultFilter()
            End If

            ' The server comes from AD_GetServerName with an empty argument. Binding uses empty
            ' user name and password with Secure authentication.
            sCorrectAddress = DirectoryHelper.AD_GetServerName("")

            If DirectoryHelper.AD_BindToDirectoryEntry(sCorrectAddress, String.Empty, String.Empty, AuthenticationTypes.Secure, _
                         objDirectoryEntry) Then
                ' The search covers the whole subtree and loads the two properties read below and
                ' by LookupAccountProperty.
                If DirectoryHelper.AD_SearchComponentDirectory(objDirectoryEntry, SearchScope.Subtree, _
                        New String() {StringTable.ReadTextAt20174Of4(), StringTable.NamePropertyKey()}, _
                        sSrvPath, objDirectorySearcher) Then
                    objSearchResultCollection = objDirectorySearcher.FindAll

                    If objSearchResultCollection.Count > 0 Then
                        ' The array is sized by the number of matches, not the number of inputs.
                        ' One address can yield several names, an unmatched address gets no slot,
                        ' and the order follows the search results.
                        ReDim sCorrectAddresses(objSearchResultCollection.Count - 1)
                        i = 0
                        For Each objSearchResult In objSearchResultCollection


                            ' Takes the first value of the NamePropertyKey property for each
                            ' result.
                            sCorrectName = objSearchResult.Properties(StringTable.NamePropertyKey())(0).ToString()

                            sCorrectAddresses(i) = sCorrectName

                            sCorrectName = String.Empty

                            i = i + 1

                        Next
                        TryFindAccount = True
                    Else
                        ' With no matches, the caller's array is set to Nothing.
                        sCorrectAddresses = Nothing
                    End If

                End If

                objDirectorySearcher.Dispose()

            End If

            objDirectoryEntry.Close()


        Catch ex As Exception

            DirectoryHelper.LogWrite(DirectoryHelper.DirectorySourceCodeError, Err.Number, ex.Message, _
                           StringTable.TextAt24998Len30(), StringTable.TextAt19462Len54())


            MessageBox.Show(ex.Message, DirectoryHelper.PROD_NAME & StringTable.TextAt6124Len16(), MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)
            TryFindAccount = False
        Finally
            ' Releases the results, searcher and entry whether the search succeeded, found nothing
            ' or failed.
            If objSearchResultCollection IsNot Nothing Then objSearchResultCollection.Dispose()
            If objDirectorySearcher IsNot Nothing Then objDirectorySearcher.Dispose()
            If objDirectoryEntry IsNot Nothing Then objDirectoryEntry.Dispose()
            objDirectorySearcher = Nothing
            objDirectoryEntry = Nothing
            objSearchResultCollection = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Return a property of the account for an email address from directory servers.
    ''' </summary>
    ''' <param name="eAddress">String, which contains email address.</param>
    ''' <returns>String with the property value or String.Empty - in other case.</returns>
    ''' <remarks></remarks>
    Public Function LookupAccountProperty(ByVal eAddress As String) As String

        Dim objDirectoryEntry As DirectoryEntry = Nothing
        Dim objDirectorySearcher As DirectorySearcher = Nothing
        Dim objSearchResult As SearchResult = Nothing
        Dim objSearchResultCollection As SearchResultCollection = Nothing

        Dim sCorrectAddress As String = String.Empty
        Dim sCorrectName As String = String.Empty
        Dim sSrvPath As String = String.Empty

        Dim bFound As Boolean = False

        Dim eResult As String = ""

        Try

            ' An empty address returns "" without contacting the directory.
            If String.IsNullOrEmpty(eAddress) Then
                Return ""
            End If

            ' The address is placed between TextAt5544Len16 and FilterEnd. That clause is then
            ' wrapped again in the same outer text TryFindAccount uses.
            sCorrectName = StringTable.TextAt5544Len16() & eAddress & StringTable.FilterEnd()
            sSrvPath = StringTable.TextAt19608Len566() & sCorrectName & StringTable.FilterEnd()

            sCorrectAddress = DirectoryHelper.AD_GetServerName("")

            If DirectoryHelper.AD_BindToDirectoryEntry(sCorrectAddress, String.Empty, String.Empty, AuthenticationTypes.Secure, _
                         objDirectoryEntry) Then

                If DirectoryHelper.AD_SearchComponentDirectory(objDirectoryEntry, SearchScope.Subtree, _
                        New String() {StringTable.ReadTextAt20174Of4(), StringTable.NamePropertyKey()}, _
                        sSrvPath, objDirectorySearcher) Then
                    objSearchResultCollection = objDirectorySearcher.FindAll

                    If objSearchResultCollection.Count > 0 Then
                        ' Only the first match is used, even if the search returns more.
                        objSearchResult = objSearchResultCollection.Item(0)


                        ' Reads the ReadTextAt20174Of4 property, the same one ResolveName copies
                        ' for a single match. TryFindAccount returns NamePropertyKey instead.
                        eResult = objSearchResult.Properties(StringTable.ReadTextAt20174Of4())(0).ToString
                        bFound = True


                    End If

                End If

                objDirectorySearcher.Dispose()

            End If

            objDirectoryEntry.Close()


        Catch ex As Exception

            DirectoryHelper.LogWrite(DirectoryHelper.DirectorySourceCodeError, Err.Number, ex.Message, _
                           StringTable.TextAt24998Len30(), StringTable.TextAt5018Len56())


            MessageBox.Show(ex.Message, DirectoryHelper.PROD_NAME & StringTable.TextAt23448Len16(), MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)

            bFound = False
        Finally
            If objSearchResultCollection IsNot Nothing Then objSearchResultCollection.Dispose()
            If objDirectorySearcher IsNot Nothing Then objDirectorySearcher.Dispose()
            If objDirectoryEntry IsNot Nothing Then objDirectoryEntry.Dispose()
            objDirectorySearcher = Nothing
            objDirectoryEntry = Nothing
            objSearchResultCollection = Nothing
        End Try

        ' Returns "" when nothing matched or an error occurred.
        Return eResult

    End Function

    ''' <summary>
    ''' Open the editor window for the given text box.
    ''' </summary>
    ''' <param name="eTo">Contains address(es) for specified parameter.</param>
    ''' <param name="eCalledFrom">The owner window of the dialog.</param>
    ''' <remarks></remarks>
    Public Sub OpenEditor(ByRef eTo As Windows.Forms.RichTextBox, ByRef eCalledFrom As Object)

        ' The boxes that are not given are passed as Nothing to the three-box overload.
        OpenEditor(eTo, Nothing, Nothing, eCalledFrom)

    End Sub

    ''' <summary>
    ''' Open the editor window for the given text boxes.
    ''' </summary>
    ''' <param name="eTo">Contains address(es) for specified parameter.</param>
    ''' <param name="eCc">Contains address(es) for specified parameter</param>
    ''' <param name="eCalledFrom">The owner window of the dialog.</param>
    ''' <remarks></remarks>
    Public Sub OpenEditor(ByRef eTo As Windows.Forms.RichTextBox, ByRef eCc As Windows.Forms.RichTextBox, ByRef eCalledFrom As Object)

        ' Passes Nothing for the Bcc box and uses the same three-box overload.
        OpenEditor(eTo, eCc, Nothing, eCalledFrom)

    End Sub

    ''' <summary>
    ''' Open the editor window for the given text boxes.
    ''' </summary>
    ''' <param name="eTo">Contains address(es) for specified parameter.</param>
    ''' <param name="eCc">Contains address(es) for specified parameter</param>
    ''' <param name="eBcc">Contains address(es) for specified parameter</param>
    ''' <param name="eCalledFrom">The owner window of the dialog.</param>
    ''' <remarks></remarks>
    Public Sub OpenEditor(ByRef eTo As Windows.Forms.RichTextBox, ByRef eCc As Windows.Forms.RichTextBox, ByRef eBcc As Windows.Forms.RichTextBox, ByRef eCalledFrom As Object)

        Try

            Dim oForm As New TextBoxEditorForm

            oForm.eTo = eTo
            oForm.eCc = eCc
            oForm.eBcc = eBcc


            ' When an owner is given it is cast to IWin32Window. An object that is not one throws
            ' InvalidCastException, which ends in the Catch block.
            If eCalledFrom IsNot Nothing Then
                oForm.ShowDialog(CType(eCalledFrom, IWin32Window))
            Else
                oForm.ShowDialog()
            End If

            ' The form is disposed once the modal dialog has closed.
            oForm.Dispose()
            oForm = Nothing

        Catch ex As Exception


            DirectoryHelper.LogWrite(DirectoryHelper.DirectorySourceCodeError, Err.Number, ex.Message, _
                        StringTable.TextAt24998Len30(), StringTable.TextAt3942Len42())

            MessageBox.Show(ex.Message, DirectoryHelper.PROD_NAME & StringTable.TextAt2882Len14(), MessageBoxButtons.OK, MessageBoxIcon.Information)
        End Try
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Search for an address on directory servers.
    ''' </summary>
    ''' <param name="nResult">SearchResultCollection object, which will contain all data found in directory servers.</param>
    ''' <param name="eAddr">The address(es) for searching.</param>
    ''' <returns>True, if the search was run, or False - in other case.</returns>
    ''' <remarks></remarks>
    Private Function FindAddress(ByRef nResult As SearchResultCollection, ByVal eAddr As String) As Boolean

        Dim objDirectoryEntry As DirectoryEntry = Nothing
        Dim objDirectorySearcher As DirectorySearcher = Nothing

        Dim sCorrectAddress As String = String.Empty
        Dim sSrvPath As String = String.Empty

        ' Becomes True once the searcher is created and run. Zero matches still count as success.
        FindAddress = False

        Try


            ' The address is inserted twice, between TextAt26926Len576 and TextAt27964Len16 and
            ' again before TextAt5900Len8.
            sSrvPath = StringTable.TextAt26926Len576() & eAddr & StringTable.TextAt27964Len16() & eAddr & StringTable.TextAt5900Len8()

            sCorrectAddress = DirectoryHelper.AD_GetServerName("")

            If DirectoryHelper.AD_BindToDirectoryEntry(sCorrectAddress, String.Empty, String.Empty, AuthenticationTypes.Secure, _
                        objDirectoryEntry) Then

                If DirectoryHelper.AD_SearchComponentDirectory(objDirectoryEntry, SearchScope.Subtree, _
                        New String() {StringTable.ReadTextAt20174Of4(), StringTable.NamePropertyKey()}, sSrvPath, objDirectorySearcher) Then

                    ' The collection goes to the caller through nResult and is not disposed here;
                    ' ResolveName disposes it.
                    nResult = objDirectorySearcher.FindAll()

                    FindAddress = True
                End If

                objDirectorySearcher.Dispose()
            End If

            objDirectoryEntry.Close()

        Catch ex As Exception

            DirectoryHelper.LogWrite(DirectoryHelper.DirectorySourceCodeError, Err.Number, ex.Message, _
                       StringTable.TextAt24998Len30(), StringTable.TextAt2806Len22())

            MessageBox.Show(ex.Message, DirectoryHelper.PROD_NAME & StringTable.TextAt21786Len10(), MessageBoxButtons.OK, _
                            MessageBoxIcon.Information)
            ' On failure nResult keeps whatever the caller passed in.
            FindAddress = False
        Finally
            ' Only the searcher and entry are released here, because the caller still uses the
            ' result collection.
            If objDirectorySearcher IsNot Nothing Then objDirectorySearcher.Dispose()
            If objDirectoryEntry IsNot Nothing Then objDirectoryEntry.Dispose()
            objDirectorySearcher = Nothing
            objDirectoryEntry = Nothing
        End Try

        Return FindAddress

    End Function

#End Region

End Class
