' Talks to a fiscal receipt device over a serial port. Each command is framed as SOH, LEN, SEQ,
' CMD, data, SEP, four checksum bytes and ETX, then written out. After a fixed wait, the data
' field is cut from whatever answer is buffered. Init, which the parameterised constructor calls,
' creates the port, and Connect must open it before any command. Every public command builds its
' data text, passes it through SendAndReceive (BuildRequest, then write, wait, read,
' ParseResponseData) and parses the returned bytes into ByRef arguments or a return value. The
' shared sequence counter, Delay and the last LEN, SEQ and BCC values persist between calls.
' PrintReceipt chains sales and totals into one receipt.
Imports System.IO.Ports

Imports System.IO
Imports DaisyConnector.Utilities
Imports DaisyConnector.Daisy

Public Class Daisy

#Region "SerialPort related properties and methods"
  ''' <summary>
  ''' Stays Nothing until Init runs, so every member that touches the port needs Init first.
  ''' </summary>
  Dim mDaisy As SerialPort = Nothing
  Public PortName As String = ""
  Public BaudRate As Int32
  Public Parity As Parity
  Public DataBits As Int32
  Public StopBits As StopBits
  ''' <summary>
  ''' Used as the wait after each write and between rereads. Init keeps it within 250 to 500 ms.
  ''' </summary>
  Public Delay As Int32 = 250
    Public Sub Init(ByVal portName As String, ByVal baudRate As Integer, ByVal parity As Parity, ByVal dataBits As Integer, ByVal stopBits As StopBits, Optional ByVal millisecondsDelay As Integer = 250)
        Me.PortName = portName
        Me.BaudRate = baudRate
        Me.Parity = parity
        Me.DataBits = dataBits
        Me.StopBits = stopBits
        ' An out-of-range value is replaced by 250, not moved to the nearer bound: 100 and 600
        ' both become 250, while 400 stays 400.
        If (millisecondsDelay < 250 OrElse millisecondsDelay > 500) Then
            millisecondsDelay = 250
        End If
        Me.Delay = millisecondsDelay
        ' The port is only created here. It stays closed until Connect opens it.
        mDaisy = New SerialPort(portName, baudRate, parity, dataBits, stopBits)
        ' Latin-1 reads each byte 00-FF as one character, so the status bytes, whose bit 7 is
        ' set, come back unchanged.
        mDaisy.Encoding = System.Text.Encoding.Latin1
    End Sub

    ''' <summary>
    ''' Leaves the port unset. Call Init before Connect, because Connect on a Nothing port fails and
    ''' surfaces as a DaisyException.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(ByVal portName As String, ByVal baudRate As Integer, ByVal parity As Parity, ByVal dataBits As Integer, ByVal stopBits As StopBits, Optional ByVal millisecondsDelay As Integer = 250)
        Init(portName, baudRate, parity, dataBits, stopBits, millisecondsDelay)
    End Sub

    ''' <summary>
    ''' Calling it again on an open port does nothing. Any failure, including a missing port, is
    ''' rethrown as a DaisyException carrying only the original message.
    ''' </summary>
    Public Sub Connect()
        Try
            If mDaisy.IsOpen Then
                Return
            End If
            mDaisy.Open()
        Catch ex As Exception
            Throw New DaisyException(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Closes only an open port, so calling it twice or before Connect does nothing.
    ''' </summary>
    Public Sub DisConnect()
        Try
            If mDaisy.IsOpen Then
                mDaisy.Close()
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

#End Region

#Region "Commands enumeration"
  'All command format and explanations are take from Daisy Fiscal Protocol.pdf file
  Private Enum Commands As Byte
        ''' <summary>
        ''' Each value is the byte sent in the CMD field. Most are the ASCII code of the command
        ''' character, while CancelReceipt is a plain byte value.
        ''' </summary>
        Feed = Asc(","c) ' 44
        Cut = Asc("-"c) ' 45
        SetDateAndTime = Asc("="c) ' 61
        GetDateAndTime = Asc(">"c) ' 62
        DisplayDateAndTime = Asc("?"c) ' 63
        PrintDiagnosticInfo = Asc("G"c) ' 71
        FDStatus = Asc("J"c) ' 74
        SetOperatorPassword = Asc("e"c) ' 101
        SetOperatorName = Asc("f"c) ' 102
        ResetSalesByOperators = Asc("h"c) ' 104
        ReportByOperators = Asc("i"c) ' 105
        LastDocumentNumber = Asc("q"c) ' 113
        OpenNonFiscal = Asc("&"c) ' 38
        PrintNonFiscalText = Asc("*"c) ' 42
        CloseNonFiscal = Asc("'"c) ' 39
        OpenFiscal = Asc("0"c) ' 48
        Sale = Asc("1"c) ' 49
        TaxRates = Asc("a"c) ' 97
        SaleByPLU = Asc(":"c) ' 58
        SubTotal = Asc("3"c) ' 51
        SaleAndDisplay = Asc("4"c) ' 52
        Total = Asc("5"c) ' 53
        PrintFiscalText = Asc("6"c) ' 54
        CancelReceipt = 130
        CloseFiscal = Asc("8"c) ' 56
        PrintDuplicateDocument = Asc("m"c) ' 109
        DailyFinReport = Asc("E"c) ' 69
    End Enum

    ''' <summary>
    ''' Single-bit masks that DeviceStatus ANDs with a status byte to test one flag at a time.
    ''' </summary>
    Private Enum Bits As Byte
        bit0 = 1
        bit1 = 2
        bit2 = 4
        bit3 = 8
        bit4 = 16
        bit5 = 32
        bit6 = 64
        bit7 = 128
    End Enum

    ''' <summary>
    ''' Limits used below: COMMENT_LEN truncates comment texts, NAME_LEN truncates operator names,
    ''' and OPER_MAX_CNT and OPER_MAX_PASS bound the operator number and password length.
    ''' </summary>
    Public Structure FDConstants
        Public Const BITMAP_X As Integer = 384
        Public Const BITMAP_Y As Integer = 144
        Public Const COMMENT_LEN As Integer = 28
        Public Const NAME_LEN As Integer = 20
        Public Const PAY_MAX_CNT As Integer = 5
        Public Const TAX_MAX_CNT As Integer = 5
        Public Const CHARS_PER_LINE As Integer = 32
        Public Const MACHNO_LEN As Integer = 10
        Public Const FMNO_LEN As Integer = 10
        Public Const REGNO_LEN As Integer = 15
        Public Const DEPT_MAX_CNT As Integer = 50
        Public Const PLU_MAX_CNT As Integer = 8000
        Public Const OPER_MAX_CNT As Integer = 20
        Public Const PAYNAME_LEN As Integer = 12
        Public Const OPER_MAX_PASS As Integer = 6
    End Structure
#End Region

#Region "Helper Methods"
    ''' <summary>
    '''   Round As Excel
    ''' </summary>
    Private Function RoundAs(ByVal Number As Decimal, ByVal Precision As Integer) As Decimal
        ' Negative precision rounds to tens, hundreds and so on. For Number 1234.5 and Precision
        ' -2 the factor is 0.01, so 12.345 rounds to 12 and dividing by 0.01 gives 1200.
        If Precision < 0 Then
            Return Math.Round(Number * CDec(10 ^ Precision), 0, MidpointRounding.AwayFromZero) / CDec(10 ^ Precision)
        Else
            ' Midpoints go away from zero, so 2.345 at precision 2 gives 2.35 and -2.345 gives
            ' -2.35.
            Return Math.Round(Number, Precision, MidpointRounding.AwayFromZero)
        End If
    End Function
#End Region

    ''' <summary>
    ''' Marks the start of a frame. ParseResponseData discards everything before the first byte with
    ''' this value.
    ''' </summary>
    Private Const SOH As Byte = &H1
    'FORMAT
    '<SOH><LEN><SEQ><CMD><DATA><SEP><BCC><ETX>
    Dim SENDPACK_LEN As Byte
    Dim RECEIVEPACK_LEN As Byte = 42
    ''' <summary>
    ''' Holds the sequence byte of the last request built. It is overwritten on every call to
    ''' BuildRequest.
    ''' </summary>
    Dim SEQ As Byte
    Private Const SEP As Byte = &H5
    ''' <summary>
    ''' In an answer this byte ends the data field. ParseResponseData copies the bytes between index
    ''' 4 and it.
    ''' </summary>
    Private Const DIVIDER As Byte = &H4
    Dim STATUS As Byte()
    Dim DATA As Byte()
    Dim BCC As Byte()
    Private Const ETX As Byte = &H3

    Private ReadOnly NAK As Byte = &H15
    Private ReadOnly SYN As Byte = &H16
    ''' <summary>
    ''' Added to the LEN byte so the length field starts counting at 0x20.
    ''' </summary>
    Private ReadOnly Offset As Byte = &H20
    ''' <summary>
    ''' One-byte sizes of the LEN, SEQ, CMD and SEP fields, summed into LEN with the data length.
    ''' </summary>
    Private ReadOnly LenLEN As Byte = 1
    Private ReadOnly LenSEQ As Byte = 1
    Private ReadOnly LenCMD As Byte = 1
    Private ReadOnly LenSEP As Byte = 1

#Region "Request Serialization"
    ''' <summary>
    ''' Function that builds the request and returns it as array of bytes
    ''' </summary>
    Private Function BuildRequest(ByVal CMD As Byte, Optional ByVal Data As String = "") As Byte()
        ' Each character is sent as one byte of code page 1251, so Cyrillic text prints as written.
        Dim baData As Byte() = System.Text.CodePagesEncodingProvider.Instance.GetEncoding(1251).GetBytes(Data)
        'pack len = len + seq + cmd + data(mlen) + sep + Offset
        SENDPACK_LEN = LenLEN + LenSEQ + LenCMD + baData.Length + LenSEP + Offset
        ' LEN counts itself, SEQ, CMD, the data bytes and SEP, plus 0x20. Data "A" gives
        ' 1+1+1+1+1+32 = 37 (0x25). Because LEN is a Byte, the data must stay within 219 bytes for
        ' the sum to fit.
        SEQ = GetSequence()
        ' The checksum covers LEN, SEQ, CMD, the data bytes and SEP, but not SOH.
        Dim CheckSum As Integer = Convert.ToInt32(SENDPACK_LEN) + Convert.ToInt32(SEQ) + Convert.ToInt32(CMD) + Convert.ToInt32(SEP)
        For Each b As Byte In baData
             CheckSum += b
        Next
        ' Build the checksum bytes
        Dim b3 As Byte = (CheckSum And &HF000) >> 12
        ' Splits the low 16 bits of the checksum into four nibbles, most significant first. Adding
        ' 0x30 to each turns checksum 0x01A3 into 0x30, 0x31, 0x3A, 0x33. Nibbles 10 to 15 become
        ' 0x3A to 0x3F, not letters.
        Dim b2 As Byte = (CheckSum And &HF00) >> 8
        Dim b1 As Byte = (CheckSum And &HF0) >> 4
        Dim b0 As Byte = (CheckSum And &HF)
        b3 += &H30
        b2 += &H30
        b1 += &H30
        b0 += &H30

        ' Kept in the BCC field, which each request overwrites.
        BCC = {b3, b2, b1, b0}

        ' Writes the frame in protocol order. Each Write of a Byte emits one byte, and the data
        ' array is written raw with no length prefix.
        Using stream As MemoryStream = New MemoryStream()
            Dim writer As BinaryWriter = New BinaryWriter(stream)
            writer.Write(SOH)
            writer.Write(SENDPACK_LEN)
            writer.Write(SEQ)
            writer.Write(CMD)
            writer.Write(baData)
            writer.Write(SEP)
            writer.Write(BCC)
            writer.Write(ETX)
            Return stream.ToArray()
        End Using
    End Function

    ''' <summary>
    ''' Shared, so all Daisy instances draw from one counter. It starts at 0x20, which makes the
    ''' first request use 0x21.
    ''' </summary>
    Private Shared mSequence As Byte = &H20

    Private Function GetSequence() As Byte
        ' Counts 0x21 up to 0x7F, then wraps back to 0x20. For example, 0x7E gives 0x7F and 0x7F
        ' gives 0x20.
        If (mSequence < &H7F) Then
            mSequence += 1
        Else
            mSequence = &H20
        End If
        Return mSequence
    End Function

#End Region

#Region "Fiscal Device Commands"
    ''' <summary>
    ''' Prints non fiscal text.
    ''' </summary>
    Public Sub PrintNonFiscalText(ByVal Text As String)
        ' Opens a non-fiscal receipt, prints one line cut to 28 characters, then closes it, as
        ' three separate exchanges.
        SendAndReceive(Commands.OpenNonFiscal)
        SendAndReceive(Commands.PrintNonFiscalText, Left(Text, FDConstants.COMMENT_LEN))
        SendAndReceive(Commands.CloseNonFiscal)
    End Sub

    ''' <summary>
    ''' Operator is idented with number and password 
    ''' </summary>
    ''' <param name="OperatorID">Number of operator [1..20]</param>
    ''' <param name="OperatorPassword">Password [0..6]</param>
    Public Sub OperatorLogin(ByVal OperatorID As Integer, ByVal OperatorPassword As String, Optional ByRef AllReceipt As Integer = Nothing, Optional ByRef FiscReceipt As Integer = Nothing)
        ' Trimming happens before the length check, so "  12 " counts as 2 characters.
        OperatorPassword = OperatorPassword.Trim()
        ' Operator numbers run from 1 to 20. Anything else is rejected before anything is sent.
        If (OperatorID < 1 OrElse OperatorID > FDConstants.OPER_MAX_CNT) Then
            Throw New DaisyException(FDStatusCodes.INVALID_OPERATOR_NUMBER)
        End If
        If (OperatorPassword.Length > FDConstants.OPER_MAX_PASS) Then
            Throw New DaisyException(FDStatusCodes.INVALID_OPERATOR_PASSWORD)
        End If
        ' Sends "id,password", for example "3,0000", with the OpenFiscal command.
        Dim bResp As Byte() = SendAndReceive(Commands.OpenFiscal, String.Format("{0},{1}", OperatorID, OperatorPassword))
        If bResp IsNot Nothing Then
            ' The answer is "all,fiscal", the two receipt counters as text. A counter that is
            ' missing leaves its ByRef argument as it was.
            Dim counters As String() = Split(System.Text.Encoding.ASCII.GetString(bResp), ",")
            If counters.Length > 0 Then Integer.TryParse(counters(0), AllReceipt)
            If counters.Length > 1 Then Integer.TryParse(counters(1), FiscReceipt)
        End If
    End Sub

    ' 49 <TAXGR><SIGH><PRICE><SINGLCH><MEASUR><PERCENT><VALUE><TEXT>:<TEXT>
    ' <TEXT>:<TEXT> - Comment 1 Comment 2 – meaning that receipt allows two lines of comments
    ' <TAXGR>-Tax group is one symbol – A,B,V,G
    Public Sub Sale(ByVal TaxGr As String, ByVal Price As Decimal, Optional ByVal Sigh As String = "+", Optional ByVal Text1 As String = "", Optional ByVal Text2 As String = "", Optional ByVal QTY As Decimal = 1, Optional ByVal Percent As Decimal = 0, Optional ByVal Netto As Decimal = 0)
        ' Blank texts are left as they are. Text2 gets a leading line feed so it prints as a
        ' second comment line, even when Text1 is empty.
        If Not String.IsNullOrWhiteSpace(Text1) Then Text1 = Left(Text1, FDConstants.COMMENT_LEN)
        If Not String.IsNullOrWhiteSpace(Text2) Then Text2 = vbLf & Left(Text2, FDConstants.COMMENT_LEN)

        ' The quantity is always sent, so the default gives "*1".
        Dim sSingleCH As String = "*" & QTY.ToString(CultureInfo.InvariantCulture)
        Dim sPercent As String = "" : If Percent <> 0 Then sPercent = "," & Percent.ToString(CultureInfo.InvariantCulture)
        Dim sNetto As String = "" : If Netto <> 0 Then sNetto = "$" & Netto.ToString(CultureInfo.InvariantCulture)

        ' Numbers are written with a decimal point whatever the thread culture, since a comma
        ' separates fields. Sale("A", 1.5D, "+", "Bread") sends "Bread" TAB "A+1.5*1". A percent is
        ' added as ",N" and a netto value as "$N", each only when nonzero.
        Dim sData As String = Text1 & Text2 & vbTab & TaxGr & Sigh & Price.ToString(CultureInfo.InvariantCulture) & sSingleCH & sPercent & sNetto

        SendAndReceive(Commands.Sale, sData)
    End Sub

    ''' <summary>
    ''' Takes Price before TaxGr, the reverse of Sale, and sends only one comment text.
    ''' </summary>
    Public Sub SaleAndDisplay(ByVal Price As Decimal, ByVal TaxGr As String, Optional ByVal Sigh As String = "+", Optional ByVal Text1 As String = "", Optional ByVal QTY As Decimal = 1, Optional ByVal Percent As Decimal = 0, Optional ByVal Netto As Decimal = 0)
        Dim sSingleCH As String = "*" & QTY.ToString(CultureInfo.InvariantCulture)
        Dim sPercent As String = "" : If Percent <> 0 Then sPercent = "," & Percent.ToString(CultureInfo.InvariantCulture)
        Dim sNetto As String = "" : If Netto <> 0 Then sNetto = "$" & Netto.ToString(CultureInfo.InvariantCulture)

        If Not String.IsNullOrWhiteSpace(Text1) Then Text1 = Left(Text1, FDConstants.COMMENT_LEN)
        Dim sData As String = Text1 & vbTab & TaxGr & Sigh & Price.ToString(CultureInfo.InvariantCulture) & sSingleCH & sPercent & sNetto

        SendAndReceive(Commands.SaleAndDisplay, sData)
    End Sub

    ''' <summary>
    ''' With no dates the request carries no data. The range is added only when both dates differ
    ''' from the default midnight value.
    ''' </summary>
    Public Function GetTaxRates(Optional ByVal StartDate As Date = #12:00:00 AM#, Optional ByVal EndDate As Date = #12:00:00 AM#) As String
        Dim DataSubcmd As String = ""
        If StartDate <> #12:00:00 AM# AndAlso EndDate <> #12:00:00 AM# Then
            ' Each date becomes DDMMYY: two-digit day, two-digit month and the last two digits of
            ' the year, with a comma between start and end.
            DataSubcmd = Format(StartDate.Day, "00") & Format(StartDate.Month, "00") & Right(Format(StartDate.Year, "0000"), 2)
            DataSubcmd &= "," & Format(EndDate.Day, "00") & Format(EndDate.Month, "00") & Right(Format(EndDate.Year, "0000"), 2)
        End If
        Dim bResp As Byte() = SendAndReceive(Commands.TaxRates, DataSubcmd)

        If bResp IsNot Nothing Then
            ' The answer is returned as raw ASCII text with no parsing.
            Return System.Text.Encoding.ASCII.GetString(bResp)
        Else
            Return ""
        End If

    End Function

    ' 51 <ENABLE><ENABLEDIS><PERCENT><VALUE>
    ' <ENABLE> - can be 0 for no subtotal or 1 to see all items and totals in receipt Bulgarian – showTotal
    ' <ENABLEDIS> - can be 0 for no display of subtotal or 1 to display subtotal on external display Bulgarian - showOnDisplay
    ' <PERCENT>,<VALUE> - format is ',NN' or ',N.N' – meaning discount for whole sale
    Public Sub SubTotal(ByRef SubTotal As Decimal, ByRef Tax_Free As Decimal, ByRef Tax1 As Decimal, ByRef Tax2 As Decimal, ByRef Tax3 As Decimal, ByRef Tax4 As Decimal, Optional ByVal ShowSubTotal As Boolean = True, Optional ByVal ShowOnExternalDisplay As Boolean = True, Optional ByVal Percent As Decimal = 0)
        Dim sPercent As String = ""
        If Percent <> 0 Then sPercent = "," & Percent.ToString(CultureInfo.InvariantCulture)
        ' The first two characters are the two flags, so the defaults send "11". Percent 5 with
        ' display off sends "10,5".
        Dim bRes As Byte() = SendAndReceive(Commands.SubTotal, String.Format("{0}{1}{2}", If(ShowSubTotal = True, 1, 0), If(ShowOnExternalDisplay = True, 1, 0), sPercent))
        If bRes IsNot Nothing Then
            ' The answer is "subtotal,tax-free,A,B,V,G". A field that is missing leaves its ByRef
            ' argument as it was.
            Dim sums As String() = Split(System.Text.ASCIIEncoding.ASCII.GetString(bRes), ",")
            If sums.Length > 0 Then Decimal.TryParse(sums(0), NumberStyles.Number, CultureInfo.InvariantCulture, SubTotal)
            If sums.Length > 1 Then Decimal.TryParse(sums(1), NumberStyles.Number, CultureInfo.InvariantCulture, Tax_Free)
            If sums.Length > 2 Then Decimal.TryParse(sums(2), NumberStyles.Number, CultureInfo.InvariantCulture, Tax1)
            If sums.Length > 3 Then Decimal.TryParse(sums(3), NumberStyles.Number, CultureInfo.InvariantCulture, Tax2)
            If sums.Length > 4 Then Decimal.TryParse(sums(4), NumberStyles.Number, CultureInfo.InvariantCulture, Tax3)
            If sums.Length > 5 Then Decimal.TryParse(sums(5), NumberStyles.Number, CultureInfo.InvariantCulture, Tax4)
        End If
    End Sub

    ' 53 <TEXT>:<TEXT><SEP><PAYMENTCODE><VALUE> 
    ' <TEXT>:<TEXT> - Comment 1 Comment 2 – meaning that receipt allows two lines of comments
    ' <PAYMENTCODE><VALUE> - can be “P” plus value for cash payment or “N” plus value for payment by card or kind. Note: It
    ' is impossible to fulfil payment for electronically with this command
    ' 53<SEP><PAYMENTCODE><VALUE>
    '                                            Answer:
    '                                                      ’53’<SEP><PAYMENTCODE_METHOD><PAYVALUE>
    '                                                     Format of <PAYMENTCODE_METHOD> - one byte 
    '                                                        ’P’ – cash, ‘N’, ‘C’, ‘D’, ‘I’, ‘J’
    Public Sub Total(Optional Text1 As String = "", Optional ByVal Text2 As String = "", Optional ByVal Payment As String = "P", Optional ByVal Amount As Decimal = 0, Optional ByRef PaidCode As String = "", Optional ByRef Change As Decimal = 0)
        ' Text1 is always cut to 28 characters, while blank Text2 is skipped.
        Text1 = Left(Text1, FDConstants.COMMENT_LEN)
        If Not String.IsNullOrWhiteSpace(Text2) Then Text2 = vbLf & Left(Text2, FDConstants.COMMENT_LEN)

        ' "P" means cash "N" means card Amount means the amount
        Dim sPayment As String = ""
        ' Payment "N" with Amount 20.5 gives "N20.5". Amount 0 sends the code alone, for example
        ' just "P".
        If Not String.IsNullOrWhiteSpace(Payment) Then sPayment = Payment ' "<SEP><PAYMENTCODE><VALUE> " 
        If Amount <> 0 Then sPayment &= Amount.ToString(CultureInfo.InvariantCulture)

        Dim sData As String = Text1 & Text2 & vbTab & sPayment

        Dim bRes As Byte() = SendAndReceive(Commands.Total, sData)
        If bRes IsNot Nothing Then
            ' The first data byte is the payment code. The rest is parsed as the change amount
            ' with a decimal point, so "P12.50" gives "P" and 12.50. An unparseable remainder
            ' raises DaisyException.
            PaidCode = Chr(bRes(0))
            ' A one-byte answer leaves an empty remainder, which fails to parse and throws.
            Dim value As String = System.Text.ASCIIEncoding.ASCII.GetString(bRes, 1, bRes.Length - 1)
            If Not Decimal.TryParse(value, NumberStyles.Number, CultureInfo.InvariantCulture, Change) Then
                Throw New DaisyException(String.Format("Unable to parse '{0}' to decimal.", value))
            End If
        End If
    End Sub

    ' 69 <TYPE>
    ' <TYPE> - Can be 0-full Z report, 1-Not reseting the fiscal memory of the device, 2-X report (no reseting inflow data)
    ' or reading the fiscal memory of the device, 3 X report in the fiscal memory of the device in the determined date
    Public Sub ZReport(Optional ByVal ClearData As Boolean = True)
        ' ClearData True sends type "0" and False sends "1".
        SendAndReceive(Commands.DailyFinReport, If(ClearData = True, "0", "1")) ' "1" - NOCLEAR : Z-type report without clearing of data
    End Sub

    ' 69 <TYPE>
    ' <TYPE> - Can be 0-full Z report, 1-Not reseting the fiscal memory of the device, 2-X report (no reseting inflow data)
    ' or reading the fiscal memory of the device, 3 X report in the fiscal memory of the device in the determined date
    Public Sub XReport(Optional ByVal ClearData As Boolean = True)
        ' ClearData True sends type "2" and False sends "3".
        SendAndReceive(Commands.DailyFinReport, If(ClearData = True, "2", "3")) ' "3" - NOCLEAR : X-type report 
    End Sub

    Public Sub OperatorLogout(Optional ByRef AllReceipt As Integer = Nothing, Optional ByRef FiscReceipt As Integer = Nothing)
        ' Sends CloseFiscal with no data. Counters missing from the answer leave their ByRef
        ' arguments unchanged.
        Dim bResp As Byte() = SendAndReceive(Commands.CloseFiscal)
        If bResp IsNot Nothing Then
            ' The same "all,fiscal" answer as OperatorLogin's.
            Dim counters As String() = Split(System.Text.Encoding.ASCII.GetString(bResp), ",")
            If counters.Length > 0 Then Integer.TryParse(counters(0), AllReceipt)
            If counters.Length > 1 Then Integer.TryParse(counters(1), FiscReceipt)
        End If
    End Sub
#End Region

#Region "Sending, receiving and further commands"
    ''' <summary>
    ''' Set by DeviceStatus and GetLastError when a status marks an error.
    ''' </summary>
    Dim mErrorOccurred As Boolean = False
    Dim mDeviceStatus As Integer = 0
    ''' <summary>
    ''' Raw text of the last answer read, cleared at the start of each exchange.
    ''' </summary>
    Dim sCOMData As String = ""

    ''' <summary>
    ''' Builds the frame, writes it, waits, reads what is buffered and returns only the data field,
    ''' or Nothing. Exceptions from the port or parser propagate to the caller.
    ''' </summary>
    Private Function SendAndReceive(ByVal OpCode As Commands, Optional ByVal Data As String = "") As Byte()
        Try
            sCOMData = ""
            Dim bRequest As Byte() = BuildRequest(OpCode, Data)
            If bRequest.Length = 0 Then
                Return Nothing
            End If
            mDaisy.Write(bRequest, 0, bRequest.Length)
            ' Waits Delay, and once more if nothing has arrived, so up to twice Delay passes
            ' before reading. ReadExisting returns only what is buffered at that moment.
            Threading.Thread.Sleep(Delay)
            If mDaisy.BytesToRead = 0 Then
                Threading.Thread.Sleep(Delay)
            End If
            sCOMData = mDaisy.ReadExisting()
            mDaisy.BaseStream.Flush()
            Return ParseResponseData(sCOMData)
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for a blank answer, such as no reply within the waits.
    ''' </summary>
    Private Function ParseResponseData(ByVal response As String) As Byte()
        If String.IsNullOrWhiteSpace(response) Then Return Nothing
        ' Converts back with the port's Latin-1 encoding, which maps each character to its
        ' original byte one for one.
        Dim vComData() As Byte = mDaisy.Encoding.GetBytes(response)
        Dim index As Integer = Array.FindIndex(vComData, 0, Function(x As Byte)
                                                                Return x = SOH
                                                            End Function)
        ' Reads again, Delay ms apart, until a buffer containing SOH (0x01) arrives. Each reread
        ' replaces the previous buffer instead of adding to it. A wait that brings nothing, as
        ' after a NAK, raises DaisyException.
        While index = -1
            Threading.Thread.Sleep(Delay)
            If mDaisy.BytesToRead = 0 Then Throw New DaisyException("The device sent no answer frame")
            response = mDaisy.ReadExisting
            vComData = mDaisy.Encoding.GetBytes(response)
            index = Array.FindIndex(vComData, 0, Function(x As Byte)
                                                     Return x = SOH
                                                 End Function)

        End While
        ' Keeps the bytes from SOH to the end, so the frame starts at index 0.
        Dim tmpRes(vComData.Length - index - 1) As Byte
        Array.Copy(vComData, index, tmpRes, 0, vComData.Length - index)
        vComData = tmpRes
        ' A frame of three bytes or fewer cannot reach the data field, which starts at index 4.
        If vComData.Length <= 3 Then
            Return Nothing
        End If
        ' The data runs from index 4 (after SOH, LEN, SEQ, CMD) up to the first 0x04. For 01 2A 21
        ' 30 '1' '2' 04, the divider is at 6, giving length 2 and data "12".
        Dim iDataLength = Array.FindIndex(vComData, 4, Function(x As Byte)
                                                           Return x = DIVIDER
                                                       End Function)
        iDataLength -= 4
        ' A missing divider (-1 becomes -5) or one at index 4 (length 0) yields Nothing.
        If iDataLength <= 0 Then
            Return Nothing
        End If
        Dim byData(iDataLength - 1) As Byte
        Array.Copy(vComData, 4, byData, 0, iDataLength)
        Return byData
    End Function

    Public Sub Feed(ByVal Lines As Int16)
        ' Lines is converted to its decimal text, so 3 is sent as "3".
        SendAndReceive(Commands.Feed, Lines)
    End Sub

    ''' <summary>
    ''' The mode is sent as text, so the default sends "2".
    ''' </summary>
    Public Sub Cut(Optional ByVal Mode As Int16 = 2)
        SendAndReceive(Commands.Cut, Mode)
    End Sub

    Public Sub SetDateAndTime(ByVal [Date] As String, ByVal Hour As String)
        ' Both strings are sent unchecked, joined by one space.
        SendAndReceive(Commands.SetDateAndTime, [Date] & Space(1) & Hour)
    End Sub

    Public Sub GetDateAndTime(ByRef [Date] As String, ByRef Hour As String)
        Dim baRes As Byte() = SendAndReceive(Commands.GetDateAndTime)
        If baRes IsNot Nothing Then
            ' Splits on single spaces. A missing part leaves its ByRef argument unchanged.
            Dim dateTime As String() = Split(System.Text.ASCIIEncoding.ASCII.GetString(baRes), Space(1))
            If dateTime.Length > 0 Then
                [Date] = dateTime(0)
            End If
            If dateTime.Length > 1 Then
                Hour = dateTime(1)
            End If
        End If
    End Sub

    Public Sub DisplayDateAndTime()
        SendAndReceive(Commands.DisplayDateAndTime)
    End Sub

    Public Sub PrintDiagnosticInfo()
        SendAndReceive(Commands.PrintDiagnosticInfo)
    End Sub

    ''' <summary>
    ''' Returns the raw data field of the status answer, or Nothing.
    ''' </summary>
    Public Function FDStatus() As Byte()
        Return SendAndReceive(Commands.FDStatus)
    End Function

    Public Sub SetOperatorPassword(ByVal OperatorID As Integer, ByVal OldPassword As String, ByVal NewPassword As String)
        ' Sends "id,old,new" with no range or length check.
        SendAndReceive(Commands.SetOperatorPassword, String.Format("{0},{1},{2}", OperatorID, OldPassword, NewPassword))
    End Sub

    Public Sub SetOperatorName(ByVal OperatorID As Integer, ByVal Password As String, ByVal Name As String)
        ' Or evaluates both comparisons, but the result matches OrElse: only 1 to 20 pass.
        If (OperatorID < 1 Or OperatorID > FDConstants.OPER_MAX_CNT) Then
            Throw New DaisyException(FDStatusCodes.INVALID_OPERATOR_NUMBER)
        End If
        ' Names longer than 20 characters are cut before sending "id,password,name".
        Name = Left(Name, FDConstants.NAME_LEN)
        SendAndReceive(Commands.SetOperatorName, String.Format("{0},{1},{2}", OperatorID, Password, Name))
    End Sub

    Public Sub ResetSalesByOperators(ByVal OperatorID As Integer, ByVal Password As String)
        SendAndReceive(Commands.ResetSalesByOperators, String.Format("{0},{1}", OperatorID, Password))
    End Sub

    Public Sub ReportByOpeators()
        SendAndReceive(Commands.ReportByOperators)
    End Sub

    Public Sub PrintDuplicateDocument(Optional ByVal DocNo As String = "", Optional ByVal Count As Integer = 1)
        If Not String.IsNullOrWhiteSpace(DocNo) Then
            DocNo = String.Format(",{0}", DocNo)
        End If
        ' Count comes first and the document number is optional. Count 2 with "15" sends "2,15",
        ' while the defaults send "1".
        SendAndReceive(Commands.PrintDuplicateDocument, String.Format("{0}{1}", Count, DocNo))
    End Sub

    Public Function LastDocNumber() As String
        Dim bRes As Byte() = SendAndReceive(Commands.LastDocumentNumber)
        If bRes Is Nothing Then
            Return ""
        Else
            Return System.Text.Encoding.ASCII.GetString(bRes)
        End If
    End Function

    ''' <summary>
    ''' Sends every item as its own sale line, then pays. IsReturnReceipt turns each item's sign to
    ''' "-".
    ''' </summary>
    Public Sub PrintReceipt(ByVal Items As List(Of Item), Optional ByVal IsReturnReceipt As Boolean = False, Optional ByVal TotalText1 As String = "", Optional ByVal TotalText2 As String = "", Optional ByVal AmountCash As Decimal = 0, Optional ByVal AmountCard As Decimal = 0, Optional ByRef PaidCode As String = "", Optional ByRef Change As Decimal = 0, Optional ByVal ShowOnDisplay As Boolean = True)
        ' Each item is put as a single line
        For Each item As Item In Items

            ' With the display on, the product name is the single comment. Otherwise productCode
            ' is the first comment line and productName the second.
            If ShowOnDisplay Then
                SaleAndDisplay(item.Price, item.TaxGrp, If(IsReturnReceipt, "-", "+"), item.productName, item.Qty, item.Percent, 0)
            Else
                Sale(item.TaxGrp, item.Price, If(IsReturnReceipt, "-", "+"), item.productCode, item.productName, item.Qty, item.Percent, 0)
            End If

        Next
        ' A nonzero card amount is paid first with code "N". A cash Total with code "P" always
        ' follows, sending just "P" when AmountCash is 0.
        If AmountCard <> 0 Then
            Total(TotalText1, TotalText2, "N", AmountCard, PaidCode, Change)
            If PaidCode = "F" Then
                Throw New DaisyException("Error calculating total sum")
            End If
        End If

        Total(TotalText1, TotalText2, "P", AmountCash, PaidCode, Change)

        ' An answer code "F" is treated as a failed total. If the answer had no data, PaidCode
        ' keeps the value from before.
        If PaidCode = "F" Then
            Throw New DaisyException("Error calculating total sum")
        End If
    End Sub

    ''' <summary>
    ''' Checks status bytes in a fixed order, and the first set bit found decides the result. Only
    ''' some flags also set mErrorOccurred. Input 0x80, 0x80, 0x88 gives FISCAL_RECEIPT_OPENED with
    ''' no error, while any first byte with bit0 set gives SYNTAX_ERROR.
    ''' </summary>
    Private Function DeviceStatus(ByVal StatusBytes As Byte()) As FDStatusCodes
        Dim ix As Int16 = 0, ReturnStatus As FDStatusCodes
        ' Reset on each call, so the flag reflects only this status.
        mErrorOccurred = False: ' assume no error
        If (StatusBytes(ix) And Bits.bit0) Then
            mErrorOccurred = True
            ReturnStatus = FDStatusCodes.SYNTAX_ERROR
        ElseIf (StatusBytes(ix) And Bits.bit1) Then
            mErrorOccurred = True
            ReturnStatus = FDStatusCodes.INVALID_COMMAND
        ElseIf (StatusBytes(ix) And Bits.bit2) Then
            ReturnStatus = FDStatusCodes.DATE_TIME_NOT_SET
        ElseIf (StatusBytes(ix) And Bits.bit3) Then
            ReturnStatus = FDStatusCodes.NO_EXTERNAL_DISPLAY
        ElseIf (StatusBytes(ix) And Bits.bit4) Then
            mErrorOccurred = True
            ReturnStatus = FDStatusCodes.PRINTING_MECHANISM_ERROR
        ElseIf (StatusBytes(ix) And Bits.bit5) Then
            ReturnStatus = FDStatusCodes.GENERAL_ERROR_0
        Else
            ' Reached only when none of bits 0 to 5 of the first byte is set. Bits not tested in
            ' any byte fall through to the next byte.
            ix += 1 'get next byte; second byte
            If (StatusBytes(ix) And Bits.bit0) Then
                ReturnStatus = FDStatusCodes.OFL_SUM_FIELDS
            ElseIf (StatusBytes(ix) And Bits.bit1) Then
                ReturnStatus = FDStatusCodes.PROHIBITED_COMMAND_IN_CURRENT_MODE
            ElseIf (StatusBytes(ix) And Bits.bit2) Then
                mErrorOccurred = True
                ReturnStatus = FDStatusCodes.RESET_MEMORY
            ElseIf (StatusBytes(ix) And Bits.bit5) Then
                ReturnStatus = FDStatusCodes.ERROR_IN_CUTTER
            ElseIf (StatusBytes(ix) And Bits.bit6) Then
                ReturnStatus = FDStatusCodes.WRONG_PASSWORD_1
            Else
                ix += 1 'next byte; third byte
                If (StatusBytes(ix) And Bits.bit0) Then
                    mErrorOccurred = True
                    ReturnStatus = FDStatusCodes.NO_PAPER
                ElseIf (StatusBytes(ix) And Bits.bit1) Then
                    ReturnStatus = FDStatusCodes.NOT_ENOUGH_PAPER
                ElseIf (StatusBytes(ix) And Bits.bit2) Then
                    ReturnStatus = FDStatusCodes.NO_PAPER_CONTROL_TAPE
                ElseIf (StatusBytes(ix) And Bits.bit3) Then
                    ReturnStatus = FDStatusCodes.FISCAL_RECEIPT_OPENED
                ElseIf (StatusBytes(ix) And Bits.bit4) Then
                    ReturnStatus = FDStatusCodes.INSUFFICIENT_PAPER_IN_EJT
                ElseIf (StatusBytes(ix) And Bits.bit5) Then
                    ReturnStatus = FDStatusCodes.NON_FISCAL_RECEIPT_OPENED
                ElseIf (StatusBytes(ix) And Bits.bit6) Then
                    ReturnStatus = FDStatusCodes.PRINT_DOCUMENT_ALLOWED
                Else
                    ' The fourth byte is skipped entirely. When no earlier flag is set, the code
                    ' reads up to index 5, so six status bytes are needed.
                    ix += 1 'next byte; forth byte
                    ix += 1 'next byte; fifth byte
                    If (StatusBytes(ix) And Bits.bit0) Then
                        mErrorOccurred = True
                        ReturnStatus = FDStatusCodes.RECORD_ERROR_IN_FM
                    ElseIf (StatusBytes(ix) And Bits.bit2) Then
                        ReturnStatus = FDStatusCodes.INVALID_RECORD_IN_FM
                    ElseIf (StatusBytes(ix) And Bits.bit3) Then
                        ReturnStatus = FDStatusCodes.ROOM_FOR_LESS_THAN_50_RECORDS_IN_FM
                    ElseIf (StatusBytes(ix) And Bits.bit4) Then
                        mErrorOccurred = True
                        ReturnStatus = FDStatusCodes.FM_FULL
                    ElseIf (StatusBytes(ix) And Bits.bit5) Then
                        mErrorOccurred = True
                        ReturnStatus = FDStatusCodes.GENERAL_ERROR_4
                    Else
                        ix += 1 'next byte; sixth byte
                        If (StatusBytes(ix) And Bits.bit0) Then
                            mErrorOccurred = True
                            ReturnStatus = FDStatusCodes.FM_OFL
                        ElseIf (StatusBytes(ix) And Bits.bit3) Then
                            ReturnStatus = FDStatusCodes.FD_IN_USE
                        ElseIf (StatusBytes(ix) And Bits.bit4) Then
                            ReturnStatus = FDStatusCodes.TAX_RATE_PROGRAMMED
                        ElseIf (StatusBytes(ix) And Bits.bit5) Then
                            ReturnStatus = FDStatusCodes.MRC_PROGRAMMED
                        ElseIf (StatusBytes(ix) And Bits.bit6) Then
                            ReturnStatus = FDStatusCodes.FM_READY
                        Else
                            ' Reached only when no tested bit in any examined byte is set.
                            ReturnStatus = FDStatusCodes.SUCCESS
                        End If
                    End If
                End If
            End If
        End If
        Return ReturnStatus
    End Function

    ''' <summary>
    ''' Masks off bit 7 and compares the rest with the listed codes. For example, 0x85 is compared
    ''' as 0x05.
    ''' </summary>
    Private Function GetLastError(ByVal StatusByte) As FDStatusCodes
        Dim tmpRes = (StatusByte And &H7F)
        If (tmpRes = FDStatusCodes.OVERFLOW _
        OrElse tmpRes = FDStatusCodes.OFL_RECEIPT _
        OrElse tmpRes = FDStatusCodes.OFL_NUM_PAYM _
        OrElse tmpRes = FDStatusCodes.BEGIN_PAYMENT _
        OrElse tmpRes = FDStatusCodes.OPER_FORBIDDEN _
        OrElse tmpRes = FDStatusCodes.SALE_VAT_GROUP_FORBIDDEN _
        OrElse tmpRes = FDStatusCodes.TOO_MANY_SIGN _
        OrElse tmpRes = FDStatusCodes.SIGN_NOT_FIRST _
        OrElse tmpRes = FDStatusCodes.INCORRECT_KEY _
        OrElse tmpRes = FDStatusCodes.INCORRECT_VALUE _
        OrElse tmpRes = FDStatusCodes.FORBIDDEN_OPER _
        OrElse tmpRes = FDStatusCodes.FORBIDDEN_VOID _
        OrElse tmpRes = FDStatusCodes.WRONG_OPERATION _
        OrElse tmpRes = FDStatusCodes.WRONG_OPERATION_PAYMENT _
        OrElse tmpRes = FDStatusCodes.NO_STOCK _
        OrElse tmpRes = FDStatusCodes.NO_NAME _
        OrElse tmpRes = FDStatusCodes.FULL_FM _
        OrElse tmpRes = FDStatusCodes.INCORRECT_PASSWORD _
        OrElse tmpRes = FDStatusCodes.WRONG_FISCAL_REPORT_RANGE _
        OrElse tmpRes = FDStatusCodes.OFL_DAILY_REP _
        OrElse tmpRes = FDStatusCodes.OVERFLOW_24 _
        OrElse tmpRes = FDStatusCodes.OFL_OPER_REP _
        OrElse tmpRes = FDStatusCodes.OFL_PLU_REP _
        OrElse tmpRes = FDStatusCodes.OVERFLOW_EJT _
        OrElse tmpRes = FDStatusCodes.NEED_DAILY_REP _
        OrElse tmpRes = FDStatusCodes.NEED_OPER_REP _
        OrElse tmpRes = FDStatusCodes.NEED_PLU_REP _
        OrElse tmpRes = FDStatusCodes.CHANGE_FORBIDDEN _
        OrElse tmpRes = FDStatusCodes.WRONG_PASSWORD) Then
            ' A match sets the error flag and returns the masked code, while any other value
            ' counts as SUCCESS.
            mErrorOccurred = True
            Return StatusByte And &H7F
        Else
            Return FDStatusCodes.SUCCESS
        End If

    End Function
#End Region

End Class
