''' <summary>
''' A stand-in for the Daisy fiscal device, not part of the library. It serves the device's
''' framing on a pseudo-terminal, writes each command it takes as one line (its paper and
''' display) and keeps only the state that its answers and printouts need.
''' </summary>
Public Class Device
    Implements IDisposable

    <DllImport("libc")> Private Shared Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc")> Private Shared Function ptsname(ByVal fd As Integer) As IntPtr
    End Function

    Private Const SOH As Byte = &H1, ETX As Byte = &H3, DIVIDER As Byte = &H4, SEP As Byte = &H5, NAK As Byte = &H15
    Private Const TaxRates As String = "18.00,0.00,0.00,0.00" ' A, B, V, G in percent
    Private Shared ReadOnly Latin1 As System.Text.Encoding = System.Text.Encoding.Latin1
    Private Shared ReadOnly Cyrillic As System.Text.Encoding = System.Text.CodePagesEncodingProvider.Instance.GetEncoding(1251)

    ''' <summary>The slave's path (/dev/pts/N), which a client opens as its serial port.</summary>
    Public ReadOnly Path As String
    Private ReadOnly Port As FileStream
    Private ReadOnly Paper As TextWriter
    Private Stopped As Boolean

    Private FiscalOpen, NonFiscalOpen As Boolean
    Private AllDocuments, FiscalDocuments As Integer
    Private ReceiptSums As New Dictionary(Of String, Decimal), DaySums As New SortedDictionary(Of String, Decimal)
    Private Paid As Decimal
    Private Clock As String
    Private OperatorNames As New SortedDictionary(Of Integer, String)

    Public Sub New(ByVal paper As TextWriter)
        Dim fd As Integer = posix_openpt(&H102) ' O_RDWR Or O_NOCTTY
        If fd < 0 OrElse grantpt(fd) <> 0 OrElse unlockpt(fd) <> 0 Then Throw New IOException("No pseudo-terminal")
        Path = Marshal.PtrToStringAnsi(ptsname(fd))
        Port = New FileStream(New Microsoft.Win32.SafeHandles.SafeFileHandle(New IntPtr(fd), True), FileAccess.ReadWrite, 0)
        Me.Paper = paper
    End Sub

    ''' <summary>Serves on a background thread until Dispose.</summary>
    Public Sub Start()
        Call New Thread(AddressOf Serve) With {.IsBackground = True}.Start()
    End Sub

    ''' <summary>Takes frames and answers them until stopped. While no client holds the port, a
    ''' read on the master fails with EIO, and it waits for the next client.</summary>
    Public Sub Serve()
        Dim frame As New List(Of Byte)
        Dim buffer(255) As Byte
        Do
            Dim count As Integer = 0
            Try
                count = Port.Read(buffer, 0, buffer.Length)
            Catch ex As IOException
            End Try
            If count = 0 Then
                If Stopped Then Port.Dispose() : Return
                Thread.Sleep(50)
            End If
            For i As Integer = 0 To count - 1
                If buffer(i) = SOH Then frame.Clear()
                frame.Add(buffer(i))
                If buffer(i) = ETX AndAlso frame(0) = SOH Then
                    Dim reply As Byte() = Answer(frame.ToArray())
                    Port.Write(reply, 0, reply.Length)
                    frame.Clear()
                End If
            Next
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Stopped = True
    End Sub

    ''' <summary>Four bytes 0x30 + each nibble of the sum of the bytes, high nibble first.</summary>
    Private Shared Function Bcc(ByVal bytes As IEnumerable(Of Byte)) As Byte()
        Dim sum As Integer = bytes.Sum(Function(b) CInt(b))
        Return {CByte(&H30 + (sum >> 12 And &HF)), CByte(&H30 + (sum >> 8 And &HF)), CByte(&H30 + (sum >> 4 And &HF)), CByte(&H30 + (sum And &HF))}
    End Function

    ''' <summary>Checks a frame SOH LEN SEQ CMD DATA 05 BCC ETX, carries out its command and frames
    ''' the answer SOH LEN SEQ CMD DATA 04 S0..S5 05 BCC ETX; a bad frame, or data that it cannot
    ''' read, gets NAK.</summary>
    Private Function Answer(ByVal frame As Byte()) As Byte()
        Dim sepAt As Integer = frame.Length - 6
        If sepAt < 3 OrElse frame(1) <> &H20 + sepAt OrElse frame(sepAt) <> SEP OrElse
           Not Bcc(frame.Skip(1).Take(sepAt)).SequenceEqual(frame.Skip(sepAt + 1).Take(4)) Then Return {NAK}
        Dim data As String
        Try
            data = Execute(ChrW(frame(3)), Cyrillic.GetString(frame, 4, sepAt - 4))
        Catch ex As FormatException
            Return {NAK}
        End Try
        Dim body As New List(Of Byte) From {0, frame(2), frame(3)}
        body.AddRange(Latin1.GetBytes(data & ChrW(DIVIDER) & Status() & ChrW(SEP)))
        body(0) = CByte(&H20 + body.Count)
        Return {SOH}.Concat(body).Concat(Bcc(body)).Concat({ETX}).ToArray()
    End Function

    ''' <summary>Six status bytes with bit 7 set; byte 2 bit 3 while a fiscal receipt is open and
    ''' bit 5 while a non-fiscal one is.</summary>
    Private Function Status() As String
        Dim s As Char() = New String(ChrW(&H80), 6).ToCharArray()
        s(2) = ChrW(&H80 Or If(FiscalOpen, 8, 0) Or If(NonFiscalOpen, &H20, 0))
        Return New String(s)
    End Function

    ''' <summary>The two document counters as text, "all,fiscal".</summary>
    Private Function Counters() As String
        Return AllDocuments & "," & FiscalDocuments
    End Function

    Private Shared Function Amount(ByVal text As String) As Decimal
        Return Decimal.Parse(text, CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Money(ByVal value As Decimal) As String
        Return value.ToString("0.00", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Carries out one command, prints its line and returns the answer's data.</summary>
    Private Function Execute(ByVal command As Char, ByVal data As String) As String
        Dim printed As String = data.Replace(vbLf, " / ").Replace(vbTab, " | ")
        Dim reply As String = ""
        Dim fields As String() = data.Split(","c)
        Select Case command
            Case "0"c
                FiscalOpen = True
                ReceiptSums.Clear()
                Paid = 0
                reply = Counters()
            Case "1"c, "4"c
                ' text[LF text2] TAB group sign price[*qty][,percent][$netto]
                Dim sale As String = data.Substring(data.IndexOf(vbTab) + 1)
                Dim group As String = sale(0)
                Dim terms As String() = sale.Substring(2).Split("$"c)(0).Split(","c)
                Dim priceQty As String() = terms(0).Split("*"c)
                Dim sum As Decimal = Amount(priceQty(0)) * If(priceQty.Length > 1, Amount(priceQty(1)), 1D)
                If terms.Length > 1 Then sum += Math.Round(sum * Amount(terms(1)) / 100, 2)
                If sale(1) = "-"c Then sum = -sum
                ReceiptSums(group) = ReceiptSums.GetValueOrDefault(group) + sum
                DaySums(group) = DaySums.GetValueOrDefault(group) + sum
            Case "3"c
                ' subtotal,tax-free,A,B,V,G; any other group is tax-free
                Dim groups As String() = {"A", "B", "V", "G"}
                Dim taxFree As Decimal = ReceiptSums.Where(Function(p) Not groups.Contains(p.Key)).Sum(Function(p) p.Value)
                Dim sums As IEnumerable(Of Decimal) = {ReceiptSums.Values.Sum(), taxFree}.Concat(groups.Select(Function(g) ReceiptSums.GetValueOrDefault(g)))
                reply = String.Join(",", sums.Select(AddressOf Money))
            Case "5"c
                If Not FiscalOpen Then
                    reply = "F"
                Else
                    Dim due As Decimal = Math.Abs(ReceiptSums.Values.Sum())
                    Dim given As String = data.Substring(data.IndexOf(vbTab) + 2)
                    Paid += If(given = "", due - Paid, Amount(given))
                    reply = If(Paid < due, "D" & Money(due - Paid), "R" & Money(Paid - due))
                End If
            Case "8"c
                FiscalOpen = False
                AllDocuments += 1
                FiscalDocuments += 1
                reply = Counters()
            Case "&"c
                NonFiscalOpen = True
            Case "'"c
                NonFiscalOpen = False
                AllDocuments += 1
            Case "="c
                Clock = data
            Case ">"c, "?"c
                reply = If(Clock, Date.Now.ToString("dd-MM-yy HH:mm:ss", CultureInfo.InvariantCulture))
                printed = reply
            Case "q"c
                reply = CStr(AllDocuments)
            Case "a"c
                reply = TaxRates
            Case "J"c
                reply = Status()
                printed = ""
            Case "E"c
                printed = data & String.Concat(DaySums.Select(Function(p) " " & p.Key & " " & Money(p.Value)))
                If data = "0" Then DaySums.Clear()
            Case "f"c
                OperatorNames(CInt(fields(0))) = fields(2)
            Case "i"c
                printed = String.Join(", ", OperatorNames.Select(Function(p) p.Key & " " & p.Value))
            Case "m"c
                printed = String.Format("{0} x duplicate of document {1}", fields(0), If(fields.Length > 1, fields(1), CStr(AllDocuments)))
            Case "G"c
                printed = String.Format("stand-in device, {0} documents", AllDocuments)
        End Select
        Paper.WriteLine(command & " " & printed)
        Return reply
    End Function

End Class
