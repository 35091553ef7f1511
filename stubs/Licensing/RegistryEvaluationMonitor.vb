' Stand-in for the licensing library's registry evaluation monitor, which the project does not
' hold; written from its callers (Application.CheckEvaluation and EvaluationDialog). Under the key
' it is given in the current user's registry it keeps the first-use date, the latest date seen and
' the use count. The latest date only moves forward, so a clock set back wins no days, and a
' first-use date after it or one that cannot be read counts as a trial long over.
Imports System.Globalization
Imports Microsoft.Win32

Namespace Infralution.Licensing.WPF

    Public Class RegistryEvaluationMonitor

        Private ReadOnly _firstUseDate As Date
        Private ReadOnly _lastUseDate As Date
        Private ReadOnly _usageCount As Integer

        ''' <summary>
        ''' Records one more use under HKEY_CURRENT_USER\registryKey; the first use starts the
        ''' evaluation.
        ''' </summary>
        Public Sub New(registryKey As String)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(registryKey)
                Dim now As Date = Date.Now
                _lastUseDate = ReadDate(key, "LastUseDate", now)
                _firstUseDate = ReadDate(key, "FirstUseDate", _lastUseDate)
                If now > _lastUseDate Then _lastUseDate = now
                If _firstUseDate > _lastUseDate Then _firstUseDate = Date.MinValue
                Integer.TryParse(Convert.ToString(key.GetValue("UsageCount"), CultureInfo.InvariantCulture), _usageCount)
                _usageCount += 1
                key.SetValue("FirstUseDate", _firstUseDate.ToString("o", CultureInfo.InvariantCulture))
                key.SetValue("LastUseDate", _lastUseDate.ToString("o", CultureInfo.InvariantCulture))
                key.SetValue("UsageCount", _usageCount, RegistryValueKind.DWord)
            End Using
        End Sub

        Public ReadOnly Property FirstUseDate As Date
            Get
                Return _firstUseDate
            End Get
        End Property

        ''' <summary>
        ''' The number of uses recorded, this one included.
        ''' </summary>
        Public ReadOnly Property UsageCount As Integer
            Get
                Return _usageCount
            End Get
        End Property

        ''' <summary>
        ''' Whole days from the first use to the latest date seen: 0 on the first day.
        ''' </summary>
        Public ReadOnly Property DaysInUse As Integer
            Get
                Return (_lastUseDate.Date - _firstUseDate.Date).Days
            End Get
        End Property

        ''' <summary>
        ''' The date kept under name; missing when there is none, Date.MinValue when it cannot be read.
        ''' </summary>
        Private Shared Function ReadDate(key As RegistryKey, name As String, missing As Date) As Date
            Dim text As String = TryCast(key.GetValue(name), String)
            If text Is Nothing Then Return If(key.GetValue(name) Is Nothing, missing, Date.MinValue)
            Dim value As Date
            If Date.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, value) Then Return value
            Return Date.MinValue
        End Function

    End Class

End Namespace
