' Stand-in for WMI (System.Management), which throws NotImplementedException under Mono: the
' query "Select * from Win32_Processor" answered from this machine's /proc/cpuinfo, one object
' per physical processor with its "NumberOfCores".
Imports System.Collections.Generic
Imports System.IO

Namespace System.Management
    Public Class ManagementObject
        Private ReadOnly properties As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Friend Sub New(name As String, value As Object)
            properties(name) = value
        End Sub

        Default Public ReadOnly Property Item(propertyName As String) As Object
            Get
                Return properties(propertyName)
            End Get
        End Property
    End Class

    Public Class ManagementObjectSearcher
        Private ReadOnly query As String

        Public Sub New(queryString As String)
            query = queryString
        End Sub

        Public Function [Get]() As List(Of ManagementObject)
            If Not query.Trim().EndsWith("Win32_Processor", StringComparison.OrdinalIgnoreCase) Then
                Throw New NotSupportedException("Only Win32_Processor is answered here: " & query)
            End If
            ' "physical id" names the package and "cpu cores" its core count, once per logical CPU.
            Dim cores As New Dictionary(Of String, Integer)
            Dim package As String = "0"
            If File.Exists("/proc/cpuinfo") Then
                For Each line As String In File.ReadAllLines("/proc/cpuinfo")
                    Dim parts = line.Split(":"c)
                    If parts.Length < 2 Then Continue For
                    Select Case parts(0).Trim()
                        Case "physical id" : package = parts(1).Trim()
                        Case "cpu cores" : cores(package) = CInt(parts(1).Trim())
                    End Select
                Next
            End If
            If cores.Count = 0 Then cores(package) = Environment.ProcessorCount
            Dim result As New List(Of ManagementObject)
            For Each count As Integer In cores.Values
                result.Add(New ManagementObject("NumberOfCores", count))
            Next
            Return result
        End Function
    End Class
End Namespace
