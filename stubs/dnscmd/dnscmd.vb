' Stand-in for dnscmd.exe, the command-line tool of Microsoft's DNS server, which this machine
' lacks. It does the two calls that the service makes:
'   dnscmd.exe /recorddelete ZONE HOST TYPE /f
'   dnscmd.exe /recordadd ZONE HOST TTL TYPE ADDRESS
' Zone ZONE is the text file dns/ZONE.dns beside dnscmd.exe, one record a line: HOST TTL TYPE ADDRESS.
' Errors give a non-zero exit code and a one-line message on standard output, as the real tool does.
Imports System.IO

Module Dnscmd

    Function Main(ByVal args() As String) As Integer
        If args.Length < 4 OrElse (args(0).ToLower() = "/recordadd" AndAlso args.Length < 6) Then
            Return Fail("Command failed: ERROR_INVALID_PARAMETER 87 0x57")
        End If

        Dim zoneFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "dns", args(1) & ".dns")
        If Not File.Exists(zoneFile) Then Return Fail("Command failed: DNS_ERROR_ZONE_DOES_NOT_EXIST 9601 0x2581")

        Dim records As New List(Of String)(File.ReadAllLines(zoneFile))
        Select Case args(0).ToLower()
            Case "/recorddelete"
                records.RemoveAll(Function(r) IsRecord(r, args(2), args(3)))
            Case "/recordadd"
                records.Add(String.Join(" ", args(2), args(3), args(4), args(5)))
            Case Else
                Return Fail("Unknown Command """ & args(0) & """ Specified -- type DnsCmd -? for help.")
        End Select
        File.WriteAllLines(zoneFile, records)

        Console.WriteLine("Command completed successfully.")
        Return 0
    End Function

    Private Function IsRecord(ByVal record As String, ByVal host As String, ByVal type As String) As Boolean
        Dim fields() As String = record.Split(New Char() {" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
        Return fields.Length >= 3 AndAlso fields(0).ToLower() = host.ToLower() AndAlso fields(2).ToUpper() = type.ToUpper()
    End Function

    Private Function Fail(ByVal message As String) As Integer
        Console.WriteLine(message)
        Return 1
    End Function

End Module
