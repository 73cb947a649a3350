' Rebuilds the scheme, host and port that a client used to reach the service, and appends
' mStrBasePath. The X-Forwarded-Host, X-Forwarded-Proto and X-Forwarded-Port headers are preferred
' over the request URI when they are present. For each header, only the first value is used, and
' within it only the first comma-separated item.
Imports System
Imports System.Linq
Imports System.Net.Http
Imports System.Web
Imports System.Net.Http.Headers

Public Module HttpRequestMessageExtensions
    <System.Runtime.CompilerServices.Extension()>
    Public Function ComputeHostAsSeenByOriginalClient(req As HttpRequestMessage) As String
        Dim hostHeader As String = req.RequestUri.Authority
        Dim scheme As String = req.RequestUri.Scheme
        Dim port As Integer = req.RequestUri.Port

        If req.Headers.Contains("X-Forwarded-Host") Then
            hostHeader = req.Headers.GetValues("X-Forwarded-Host").First().Split(","c)(0)
        End If

        If req.Headers.Contains("X-Forwarded-Proto") Then
            Dim proto As String = req.Headers.GetValues("X-Forwarded-Proto").First()
            If proto.IndexOf(",") <> -1 Then
                proto = proto.Split(","c)(0)
            End If

            scheme = proto
        End If

        If req.Headers.Contains("X-Forwarded-Port") Then
            Dim portHeader As String = req.Headers.GetValues("X-Forwarded-Port").First()
            If portHeader.IndexOf(",") <> -1 Then
                portHeader = portHeader.Split(","c)(0)
            End If

            ' If the value cannot be parsed, TryParse sets port to 0.
            Integer.TryParse(portHeader, port)
        End If


        If mBolDebugLog Then
            Try
                WriteLog(scheme & "://" & hostHeader & mStrBasePath, 0, Nothing)
            Catch ex As Exception

            End Try
        End If
        If ("http".Equals(scheme, StringComparison.InvariantCultureIgnoreCase) AndAlso port = 80) OrElse
         ("https".Equals(scheme, StringComparison.InvariantCultureIgnoreCase) AndAlso port = 443) Then
            Return scheme & "://" & hostHeader & mStrBasePath
        Else
            ' A port sent apart by the proxy is added to a host that carries none.
            Return scheme & "://" & hostHeader & If(req.Headers.Contains("X-Forwarded-Port") AndAlso Not hostHeader.Contains(":"), ":" & port, "") & mStrBasePath
        End If

    End Function
End Module
