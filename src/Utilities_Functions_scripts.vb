Imports System.Runtime.InteropServices
Imports System.IO.Ports
Imports Microsoft.Win32


Partial Public Module Utilities
#Region "Functions"

  
    ''' <summary>
    ''' Builds the display text for a device error code. The result is always "ECR Error: [" &amp;
    ''' code &amp; "] " &amp; text. GetMessage(26, ErrMessageLanguage.English) gives "ECR Error:
    ''' [26] Attempt to sale a PLU with a quantity bigger than its stock". The language defaults to
    ''' Georgian, and DaisyException relies on that default.
    ''' </summary>
    Public Function GetMessage(ByVal ErrCode As Integer, Optional ByVal ErrMsgLang As ErrMessageLanguage = ErrMessageLanguage.Georgian) As String

        ' Every Case, including Case Else, assigns this, so it is never Nothing at the return.
        Dim i As String
        ' The prefix is English for both languages; the Georgian check below assigns the same
        ' value again.
        Dim msg As String = "ECR Error: "

        ' The test is a plain equality, so English and any other value of the enum, including an
        ' undefined integer cast to it, skip it here. The same values also take the Else branch
        ' inside every Case below.
        If ErrMsgLang = ErrMessageLanguage.Georgian Then
            msg = "ECR Error: "
        End If

        ' Case values match FDStatusCodes. Codes with no Case, such as 0 (SUCCESS) and the -1 of a
        ' message-only DaisyException, fall to Case Else.
        Select Case ErrCode

            ' Case values are distinct integers, so each code reaches at most one branch. A second
            ' Case with a value already listed would compile but never run, because the first
            ' matching Case wins.
            Case 1
                ' Only codes 1 and 3 have Georgian text. Every other Case returns the same English
                ' text for both languages, so changing the language alters nothing for them.
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    ' This literal and the one for code 3 are the only non-ASCII text in the
                    ' function. Georgian callers therefore see readable characters only if the
                    ' source file's encoding keeps them and whatever displays the result can
                    ' render Georgian script.
                    i = "ეს ოპერაცია გამოიწვევს გადავსებას"
                Else
                    ' Because the parameter defaults to Georgian, a caller gets this English text
                    ' only by passing ErrMessageLanguage.English or another non-Georgian value.
                    ' GetMessage(1, ErrMessageLanguage.English) returns "ECR Error: [1] This
                    ' operation will lead to overflow".
                    i = "This operation will lead to overflow"
                End If

                ' Visual Basic cases never fall through, so each Exit Select ends a case that
                ' would end anyway; removing one changes nothing.
                Exit Select
            ' Code 2 has no Case, so GetMessage(2) skips from here to Case Else and returns "ECR
            ' Error: [2] Unknown Error". Code 5 behaves the same way, since the next Case after 4
            ' is 6.
            Case 3
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    ' With the default language the result mixes scripts: the English prefix and
                    ' bracketed number come first, then this Georgian text, as GetMessage(3)
                    ' shows.
                    i = "ამ ჩეკში აღარ გაქვთ მეტი ტრანზაქციის შესრულების უფლება"
                Else
                    i = "You are not authorized to do more transactions in this receipt"
                End If


                Exit Select
            ' Both branches hold English text, so choosing Georgian still gives English here.
            Case 4
                ' The language If inside each Case runs only after the Select has matched the
                ' code. The language therefore never affects which Case is chosen, only which of
                ' its two literals is assigned.
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    ' Giving this code Georgian text means replacing only this literal, as cases 1
                    ' and 3 do. The Else literal stays what non-Georgian callers receive.
                    i = "You are not authorized to make more payments in this receipt"
                Else
                    i = "You are not authorized to make more payments in this receipt"
                End If

                Exit Select
            Case 6
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Attempt to begin a sale after a payment has been started"
                Else
                    i = "Attempt to begin a sale after a payment has been started"
                End If

                Exit Select
            Case 7
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "You are not authorized for this operation"
                Else
                    i = "You are not authorized for this operation"
                End If

                Exit Select
            Case 8
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Forbidden for sale VAT group"
                Else
                    i = "Forbidden for sale VAT group"
                End If

                Exit Select
            ' Codes 9 to 11 have no Case and come back as "Unknown Error" with their own number in
            ' brackets, so an unlisted device code is still visible to whoever reads the message.
            Case 12
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "More than one decimal point has been entered"
                Else
                    i = "More than one decimal point has been entered"
                End If

                Exit Select
            Case 13
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "The symbol '+'or '-' is not in first position"
                Else
                    i = "The symbol '+'or '-' is not in first position"
                End If

                Exit Select
            ' The jump from 13 to 20 leaves 14 through 19 to Case Else as well. For example,
            ' GetMessage(15) gives "ECR Error: [15] Unknown Error".
            Case 20
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "In this case, you have chosen the wrong key"
                Else
                    i = "In this case, you have chosen the wrong key"
                End If

                Exit Select
            Case 21
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "The value is out of the acceptable range"
                Else
                    i = "The value is out of the acceptable range"
                End If

                Exit Select
            Case 22
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    ' The text points the user to a device parameter by number instead of
                    ' describing the cause.
                    i = "See system parameter 10"
                Else
                    i = "See system parameter 10"
                End If

                Exit Select
            ' Code 23 covers a plain void and code 24 a deep void of a transaction that does not
            ' exist. Like every Case, they only describe the failure and do not act on it.
            Case 23
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Operation 'VOID' is impossible"
                Else
                    i = "Operation 'VOID' is impossible"
                End If

                Exit Select
            Case 24
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    ' The double space after "Attempt" is part of the literal and reaches the
                    ' output unchanged, since nothing trims or normalises whitespace before the
                    ' return.
                    i = "Attempt  to make deep void to non-existing transaction"
                Else
                    i = "Attempt  to make deep void to non-existing transaction"
                End If

                Exit Select
            Case 25
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Attempt to make payment before receipt is opened"
                Else
                    i = "Attempt to make payment before receipt is opened"
                End If

                Exit Select
            Case 26
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Attempt to sale a PLU with a quantity bigger than its stock"
                Else
                    i = "Attempt to sale a PLU with a quantity bigger than its stock"
                End If

                Exit Select
            ' Codes 27 and 28 sit between the Cases for 26 and 29 without entries of their own, so
            ' they also produce "Unknown Error".
            Case 29
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Attempt to sale an ITEM without a PLU name"
                Else
                    i = "Attempt to sale an ITEM without a PLU name"
                End If

                Exit Select
            Case 30
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Fiscal memory is full"
                Else
                    i = "Fiscal memory is full"
                End If

                Exit Select
            Case 51
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "The transmitted string from the PC during erasing the EJT is not correct"
                Else
                    i = "The transmitted string from the PC during erasing the EJT is not correct"
                End If

                Exit Select
            ' Codes 66 and 316 both concern a password but have different texts. The bracketed
            ' number is what tells the two apart in the returned string.
            Case 66
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Incorrect password"
                Else
                    i = "Incorrect password"
                End If

                Exit Select
            Case 75
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Wrong range for fiscal report"
                Else
                    i = "Wrong range for fiscal report"
                End If

                Exit Select
            Case 81
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "The daily financial report is overflowed"
                Else
                    i = "The daily financial report is overflowed"
                End If

                Exit Select
            Case 82
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "More than 24 hours without a daily report"
                Else
                    i = "More than 24 hours without a daily report"
                End If

                Exit Select
            Case 83
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "The report by operators is overflowed"
                Else
                    i = "The report by operators is overflowed"
                End If

                Exit Select
            Case 84
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "The report by PLU's is overflowed"
                Else
                    i = "The report by PLU's is overflowed"
                End If

                Exit Select
            ' Code 88 reports the EJT as overflowed, while 324 reports insufficient paper in it.
            ' Code 51, about erasing it, is separate again; nothing here groups these codes
            ' together.
            Case 88
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "The EJT is overflowed"
                Else
                    i = "The EJT is overflowed"
                End If

                Exit Select
            Case 91
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "The daily financial report must be zeroed before executing the requested operation"
                Else
                    i = "The daily financial report must be zeroed before executing the requested operation"
                End If

                Exit Select
            Case 92
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "The report by operators must be zeroed before executing the requested operation"
                Else
                    i = "The report by operators must be zeroed before executing the requested operation"
                End If

                Exit Select
            Case 93
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "The  report by PLUs must be zeroed before executing the requested operation"
                Else
                    ' Unlike the texts for 91 and 92, this one has two spaces after "The". Any
                    ' code that compares returned messages against expected strings must match
                    ' that spacing exactly.
                    i = "The  report by PLUs must be zeroed before executing the requested operation"
                End If

                Exit Select
            Case 97
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "It is forbidden to change the value of this field"
                Else
                    i = "It is forbidden to change the value of this field"
                End If

                Exit Select
            Case 108
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    ' The leading space yields a double space after the bracket: "ECR Error: [108]
                    ' 3 consecutive attempts to enter a wrong password".
                    i = " 3 consecutive attempts to enter a wrong password"
                Else
                    i = " 3 consecutive attempts to enter a wrong password"
                End If

                Exit Select
            Case 200
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    ' The ranges stated here and under 201, 1 to 20 and 0 to 99999999, exist only
                    ' as message text. GetMessage itself checks no operator number or password.
                    i = "Opeator number must be between 1 and 20"
                Else
                    i = "Opeator number must be between 1 and 20"
                End If

                Exit Select
            Case 201
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Operator password must not be repeated, and must be between 0 and 99999999"
                Else
                    i = "Operator password must not be repeated, and must be between 0 and 99999999"
                End If

                Exit Select
            ' From 300 the case values form a second run. Its gaps, such as 306 to 309, 313 to 314
            ' and 317 to 319, also fall to Case Else.
            Case 300
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Syntax error"
                Else
                    i = "Syntax error"
                End If

                Exit Select
            Case 301
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Invalid command"
                Else
                    i = "Invalid command"
                End If

                Exit Select
            Case 302
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Date and time are not set"
                Else
                    i = "Date and time are not set"
                End If

                Exit Select
            Case 303
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "No external display"
                Else
                    i = "No external display"
                End If

                Exit Select
            Case 304
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Printing mechanism error"
                Else
                    i = "Printing mechanism error"
                End If

                Exit Select
            Case 305
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "General error"
                Else
                    i = "General error"
                End If

                Exit Select
            Case 310
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Overflow of sum fields"
                Else
                    i = "Overflow of sum fields"
                End If

                Exit Select
            Case 311
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Prohibited command in current mode"
                Else
                    i = "Prohibited command in current mode"
                End If

                Exit Select
            Case 312
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Reset memory"
                Else
                    i = "Reset memory"
                End If

                Exit Select
            Case 315
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Error in cutter"
                Else
                    i = "Error in cutter"
                End If

                Exit Select
            Case 316
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Wrong password"
                Else
                    i = "Wrong password"
                End If

                Exit Select
            ' Codes 320, 321 and 322 each describe a paper shortage with a different text, the
            ' last naming the control tape. Each keeps its own number in the output.
            Case 320
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "No paper"
                Else
                    i = "No paper"
                End If

                Exit Select
            Case 321
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Not enough paper"
                Else
                    i = "Not enough paper"
                End If

                Exit Select
            Case 322
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "No paper (control tape)"
                Else
                    i = "No paper (control tape)"
                End If

                Exit Select
            Case 323
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    ' Codes 323 and 325 both report an open receipt, fiscal and non-fiscal
                    ' respectively, so a caller can distinguish them by code or by text.
                    i = "Fiscal receipt is opened"
                Else
                    i = "Fiscal receipt is opened"
                End If

                Exit Select
            Case 324
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Insufficient paper in EJT"
                Else
                    i = "Insufficient paper in EJT"
                End If

                Exit Select
            Case 325
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Non-Fiscal receipt is opened"
                Else
                    i = "Non-Fiscal receipt is opened"
                End If

                Exit Select
            ' 326 and 356 report a ready state rather than a failure, yet their messages still
            ' carry the "ECR Error: " prefix.
            Case 326
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Print of document is allowed"
                Else
                    i = "Print of document is allowed"
                End If

                Exit Select
            Case 340
                ' Fiscal memory appears under several codes (30, 340, 342, 343, 344, 350, 356).
                ' The function keeps no state between calls, so the same code and language always
                ' yield the same string.
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Record error in fiscal memory"
                Else
                    i = "Record error in fiscal memory"
                End If

                Exit Select
            Case 342
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Invalid record in fiscal memory"
                Else
                    i = "Invalid record in fiscal memory"
                End If

                Exit Select
            Case 343
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    ' The figure 50 appears only inside the message text; nothing in this function
                    ' counts or checks records.
                    i = "Room for less than 50 records in fiscal memory"
                Else
                    i = "Room for less than 50 records in fiscal memory"
                End If

                Exit Select
            ' 344 has the same meaning as 30, with slightly different wording.
            Case 344
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Fiscal memory full"
                Else
                    i = "Fiscal memory full"
                End If

                Exit Select
            ' Same text as 305; the bracketed number in the result is the only way to tell the two
            ' general errors apart.
            Case 345
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "General error"
                Else
                    i = "General error"
                End If

                Exit Select
            Case 350
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "FM overflowed"
                Else
                    i = "FM overflowed"
                End If

                Exit Select
            Case 353
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    ' Code 353 says the device is in use. As with every other Case, only text is
                    ' returned, so any retry or wait is left to the caller.
                    i = "Fiscal device in use"
                Else
                    i = "Fiscal device in use"
                End If

                Exit Select
            Case 354
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Tax rate is programmed"
                Else
                    i = "Tax rate is programmed"
                End If

                Exit Select
            Case 355
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "MRC is programmed"
                Else
                    i = "MRC is programmed"
                End If

                Exit Select
            Case 356
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "FM ready"
                Else
                    i = "FM ready"
                End If

                Exit Select
            ' Unknown codes still return a usable string instead of throwing, so a DaisyException
            ' can be built from any integer.
            Case Else
                ' Any integer the earlier Cases miss lands here, from negative values up to
                ' Integer.MaxValue, which shows as "ECR Error: [2147483647] Unknown Error". The
                ' number is converted to text during concatenation, so large values cause no
                ' overflow.
                If ErrMsgLang = ErrMessageLanguage.Georgian Then
                    i = "Unknown Error"
                Else
                    i = "Unknown Error"
                End If

                ' Every path through the Select assigns i before the return. A new Case that left
                ' i unassigned in one branch would make that branch end at the bracket, because &
                ' treats a Nothing string as empty.
                Exit Select
        End Select

        ' The code is the plain integer with no padding, so code 1 shows as "[1]" and -1 shows as
        ' "[-1]".
        Return msg & "[" & ErrCode & "] " & i
    End Function

#End Region
End Module
