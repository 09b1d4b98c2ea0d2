Imports System.Net

Public Module LocalHost

  Private ReadOnly selfNames As String() = {"LOCALHOST", "127.0.0.1", "::1"}

  ''' <summary>
  ''' Resolved once when the module is first used, so addresses gained later are not seen.
  ''' </summary>
  Private localIPs As IPAddress() = Dns.GetHostAddresses(Dns.GetHostName())

  Private Function Canonize(ByVal arg As String) As String
    ' For example, " local host " becomes "LOCALHOST".
    Return arg.ToUpper().Trim().Replace(" ", "")
  End Function

  ''' <summary>
  ''' True when any resolved address is loopback or one of this machine's. A resolution failure
  ''' gives False.
  ''' </summary>
  Private Function IsLocalIpAddress(ByVal host As String) As Boolean
    Try
      ' Get resolved IP addresses.
      Dim hostIPs As IPAddress() = Dns.GetHostAddresses(host)
      ' If an IP matches any resolved address, then we can be considered local.
      For Each hostIP As IPAddress In hostIPs
        ' Is this a loopback?
        If IPAddress.IsLoopback(hostIP) Then
          Return True
        End If

        ' Test if any resolved address is this computer.
        For Each localIP As IPAddress In localIPs
          If hostIP.Equals(localIP) Then
            Return True
          End If
        Next
      Next

    Catch
      ' Lookup failed, probably due to an unresolvable name.
    End Try
    Return False
  End Function

  ''' <summary>
  ''' Indicates whether the specified host points to THIS computer
  ''' </summary>
  Public Function IsComputerSelf(ByVal host As String) As Boolean
    If String.IsNullOrEmpty(host) Then
      Return False
    End If
    ' Only the text before the first colon is compared by name, so "myhost:8080" becomes
    ' "MYHOST".
    Dim name As String = Canonize(host)
    ' If it contains a port number, strip it off.
    name = name.Split(":"c)(0)
    ' Optimization: compare with well-known names first.
    If Array.IndexOf(selfNames, name) >= 0 Then
      Return True
    End If

    ' Check for name of local machine.
    If Canonize(Environment.MachineName) = name Then
      Return True
    End If

    ' Check local IP addresses. (May causes reverse DNS?)
    Return (name <> String.Empty AndAlso IsLocalIpAddress(name)) OrElse IsLocalIpAddress(host)
  End Function
End Module
