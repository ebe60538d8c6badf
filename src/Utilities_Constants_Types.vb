Partial Public Module Utilities

#Region "Constants"

    ''' <summary>
    ''' Selects the text language in GetMessage, where Georgian is the default.
    ''' </summary>
    Public Enum ErrMessageLanguage As Short

        Georgian = 1

        English = 2

    End Enum
#End Region

#Region "Types"
    Public Class DaisyException
        Inherits Exception

        ''' <summary>
        ''' -1 marks an exception raised from a plain message rather than a device code. No
        ''' FDStatusCodes member uses -1.
        ''' </summary>
        Private _ErrCode As Integer = -1

        Public Property ErrCode() As Integer
            Get
                Return _ErrCode
            End Get
            Set(ByVal Value As Integer)
                _ErrCode = Value
            End Set
        End Property

        Public Sub New(ByVal ErrCode As Integer)
            ' Message comes from GetMessage with its default language, Georgian, so it always
            ' reads "ECR Error: [code] text". Code 21 gives "ECR Error: [21] The value is out of
            ' the acceptable range".
            MyBase.New(Utilities.GetMessage(ErrCode))
            Me.ErrCode = ErrCode
        End Sub

        ''' <summary>
        ''' Use this for errors that have no device code. ErrCode stays -1, so callers can tell
        ''' these apart from device errors.
        ''' </summary>
        Public Sub New(ByVal message As String)
            MyBase.New(message)
            ErrCode = -1
        End Sub
    End Class
    Public Class Item

        Property productCode As String = ""
        Property productName As String = ""
        ''' <summary>
        ''' The default is one space, not an empty string.
        ''' </summary>
        Property TaxGrp As String = " "
        Property Price As Decimal = 0D
        ''' <summary>
        ''' Quantity defaults to one unit, so an Item given only a price counts once.
        ''' </summary>
        Property Qty As Decimal = 1D
        Private mPercent As Decimal = 0D
        Public Property Percent As Decimal

            Get
                Return mPercent
            End Get
            Set(value As Decimal)
                mPercent = value
            End Set
        End Property


    End Class
    ''' <summary>
    ''' Status codes reported by the fiscal device. GetMessage keys on the same numbers, so a value
    ''' added here also needs a Case there or its message reads "Unknown Error".
    ''' </summary>
    Public Enum FDStatusCodes As Integer

        '/* +++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

        '   Error Messages Returned by EcrError
        '   +++++++++++++++++++++++++++++++++++

        '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++  */

        SUCCESS = 0  ' /* Successful */

        OVERFLOW = 1  ' /* An overflow will occur */

        OFL_RECEIPT = 3  ' /* Overflow of receipts  */

        OFL_NUM_PAYM = 4  ' /* Overflow of the number of payments */

        BEGIN_PAYMENT = 6  ' /* Attempt to begin a sale after a payment has been started
        '                               OR
        '                               attempt to begin a payment after no sale has been performed */

        OPER_FORBIDDEN = 7  ' /* Operation is forbidden */

        SALE_VAT_GROUP_FORBIDDEN = 8  ' /* Operation is not allowed for Sale VAT group */

        TOO_MANY_SIGN = 12  ' /* Forbidden by the internal procedure format control (more than one decimal point has been entered)*/

        SIGN_NOT_FIRST = 13  ' /*  Forbidden by the internal procedure format control (The symbol + and - is not in first position) */

        INCORRECT_KEY = 20  ' /* Incorrect key */

        INCORRECT_VALUE = 21  ' /* The value is out of range */

        FORBIDDEN_OPER = 22  ' /* Operation is forbidden by the FD */

        FORBIDDEN_VOID = 23  ' /* Operation 'VOID' is impossible */

        WRONG_OPERATION = 24  ' /* Attempt to void more than one transaction or 4 consecutive voids*/

        WRONG_OPERATION_PAYMENT = 25  ' /* Attempt to make a payment before the receipt is opened */ " /* error code changed from 4 to 25 */

        NO_STOCK = 26  ' /* PLU has no stock */

        NO_NAME = 29  ' /* ITEM is sold without a PLU name*/

        FULL_FM = 30  '  /* Fiscal memory is full */

        INCORRECT_TRANSMITTED_STRING = 51  '  /* The transmitted string from the PC Daisy during encrypting the EJT is not correct */

        INCORRECT_PASSWORD = 66  ' /* Incorrect password */

        WRONG_FISCAL_REPORT_RANGE = 75  ' /* Wrong range for fiscal report */

        OFL_DAILY_REP = 81  ' /* Daily financial report is overflowed */

        OVERFLOW_24 = 82  ' /* More than 24 hours without a daily report (recommendation to take report) */

        OFL_OPER_REP = 83  ' /* Report by operators is overflowed */

        OFL_PLU_REP = 84  ' /* Report by PLUs is overflowed */

        OVERFLOW_EJT = 88  '  /* EJT is overflowed */

        NEED_DAILY_REP = 91  ' /* Daily financial report must be zeroed before the requested operation */

        NEED_OPER_REP = 92  ' /* Report by operators must be zeroed before the requested operation */

        NEED_PLU_REP = 93  ' /* Report by PLUs must be zeroed before the requested operation */

        CHANGE_FORBIDDEN = 97  ' /* It is forbidden to change the value of this field */

        WRONG_PASSWORD = 108  '  /*  3 consecutive attempts to enter a wrong password */

        INVALID_OPERATOR_NUMBER = 200  ' /* Opeator number must be between 1 and 20 */

        INVALID_OPERATOR_PASSWORD = 201  ' Operator password must not be repeated, and must be between 0 and 99999999 */

        '/* OPY ERRORS  */

        SYNTAX_ERROR = 300  ' /* Syntax error  */

        INVALID_COMMAND = 301  '   /* Invalid command code */

        DATE_TIME_NOT_SET = 302  '  /* Date and time are not set  */

        NO_EXTERNAL_DISPLAY = 303  ' /* No external display */

        PRINTING_MECHANISM_ERROR = 304  ' /* Printing mechanism error */

        GENERAL_ERROR_0 = 305  '  /* General error */

        OFL_SUM_FIELDS = 310  ' /* Overflow of sum fields: VAT, Total Sum, Paid Sum*/

        PROHIBITED_COMMAND_IN_CURRENT_MODE = 311  ' /* Prohibited command in the respective mode */

        RESET_MEMORY = 312  ' /* RESET memory */

        ERROR_IN_CUTTER = 315  ' /* Error in cutter */

        WRONG_PASSWORD_1 = 316  ' /* Wrong password */

        NO_PAPER = 320  ' /* No paper */

        NOT_ENOUGH_PAPER = 321  ' /* Not enough paper to print the whole text of the current fiscal operation */

        NO_PAPER_CONTROL_TAPE = 322  ' /* No paper (control tape */

        FISCAL_RECEIPT_OPENED = 323  ' /* Fiscal receipt is opened */

        INSUFFICIENT_PAPER_IN_EJT = 324  '/* Insufficient paper in EJT */

        NON_FISCAL_RECEIPT_OPENED = 325  '/* Non fiscal receipt is opened */

        PRINT_DOCUMENT_ALLOWED = 326  ' /*  Print of document is allowed */

        RECORD_ERROR_IN_FM = 340  ' /* Record error in FM */

        INVALID_RECORD_IN_FM = 342  ' /* Invalid record in FM */

        ROOM_FOR_LESS_THAN_50_RECORDS_IN_FM = 343  ' /* Room for less than 50 records in FM */

        ''' <summary>
        ''' Same meaning as FULL_FM (30) but a distinct value; compare against both when testing for
        ''' a full fiscal memory.
        ''' </summary>
        FM_FULL = 344  ' /* Fiscal memory is full */

        ''' <summary>
        ''' Same "General error" meaning as GENERAL_ERROR_0 (305); only the number tells them apart.
        ''' </summary>
        GENERAL_ERROR_4 = 345  ' /* General error */

        FM_OFL = 350  ' /* Fiscal memory is overflowed */

        FD_IN_USE = 353  ' /* Fiscal device is in use */

        TAX_RATE_PROGRAMMED = 354  ' /* Tax rate is programmed */

        MRC_PROGRAMMED = 355  ' /* MRC is programmed */

        FM_READY = 356  '/* FM ready (appropriate for SMF FP models */
        '==========================================
    End Enum
#End Region

End Module
