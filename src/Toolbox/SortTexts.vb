' Compares strings for sorting, with an option for natural ordering in which digit runs are
' compared by value. Strings that are entirely numeric are compared as numbers. Otherwise, in
' natural mode, the equal non-digit prefix and suffix are stripped and the leading numbers read by
' Val are compared, recursing on what follows them when they are equal.
Imports TextResources

Namespace Toolbox
Public Class SortTexts
    Inherits Comparer(Of String)

    ''' <summary>
    ''' Set once in the constructor. False means plain CompareTo after the purely numeric check.
    ''' </summary>
    Private ReadOnly mNaturalSort As Boolean = True
    ''' <summary>
    ''' Konstruktor
    ''' </summary>
    ''' <param name="NaturalSort">True = Zahlen werden logisch sortiert. 
    ''' False = Zahlen werden wie Zeichen sortiert</param>
    Public Sub New(Optional NaturalSort As Boolean = True)
        mNaturalSort = NaturalSort
    End Sub
    Public Overrides Function Compare(value1 As String, value2 As String) As Integer

        ' Nothing is treated as StringTable.GetString0() for both arguments, so it never causes an
        ' exception.
        If value1 Is Nothing Then
            value1 = StringTable.GetString0()
        End If
        If value2 Is Nothing Then
            value2 = StringTable.GetString0()
        End If

        If value1 = value2 Then
            Return 0
        End If

        ' text absolut numerisch?
        Dim valX1 As Double
        Dim valX2 As Double
        If ValX(value1, valX1) = True Then
            If ValX(value2, valX2) = True Then
                Return valX1.CompareTo(valX2)
            End If
        End If

        ' logical sort AZ2 .. AZ10
        ' normal Sort AZ10 .. AZ2
        If mNaturalSort = False Then
            Return value1.CompareTo(value2)
        End If

        ' Example: "AZ2" and "AZ10" lose "A" and then "Z", which leaves "2" and "10". Stripping
        ' stops at the first digit or at the first differing character.
        If value1.Length > 0 And value2.Length > 0 And _
            Mid(value1, 1, 1) = Mid(value2, 1, 1) And IsNumeric(Mid(value1, 1, 1)) = False Then
            Do
                value1 = value1.Substring(1)
                value2 = value2.Substring(1)
            Loop While (value1.Length > 0 And value2.Length > 0 And _
                       Mid(value1, 1, 1) = Mid(value2, 1, 1) And _
                       IsNumeric(Mid(value1, 1, 1)) = False)
        End If

        ' Equal trailing non-digit characters are stripped as well, so a shared suffix does not
        ' affect the numeric comparison.
        If value1.Length > 0 And value2.Length > 0 Then
            Dim letter1 As String
            Dim letter2 As String
            Do
                letter1 = value1.Substring(value1.Length - 1)
                letter2 = value2.Substring(value2.Length - 1)
                If (letter1 = letter2) And (IsNumeric(letter1) = False) Then
                    value1 = value1.Substring(0, value1.Length - 1)
                    value2 = value2.Substring(0, value2.Length - 1)
                    If value1.Length <= 0 Then
                        Exit Do
                    End If
                Else
                    Exit Do
                End If
            Loop While value1.Length > 0 And _
                       value2.Length > 0
        Else
            ' sort normal Strings
            Return value1.CompareTo(value2)
        End If

        Dim num1 As Double
        Dim num2 As Double
        Dim value1s As String = StringTable.GetString0()
        Dim value2s As String = StringTable.GetString0()

        Try
            ' Continuing the example, Val gives 2 and 10. Both strings start with their number's
            ' text, so 2.CompareTo(10) places "AZ2" before "AZ10".
            num1 = Val(value1)
            num2 = Val(value2)
        Catch
            Return value1.CompareTo(value2)
        End Try

        value1s = num1.ToString
        value2s = num2.ToString

        If value1.StartsWith(value1s) And value2.StartsWith(value2s) Then
            If num1 = num2 Then
                Try
                    ' Equal numbers: the digits are cut off and the remainders are compared
                    ' recursively. An exception while cutting yields 0.
                    value1 = value1.Substring(num1.ToString.Length)
                    value2 = value2.Substring(num2.ToString.Length)
                    Return Me.Compare(value1, value2)
                Catch
                    Return 0
                End Try
            Else
                Return num1.CompareTo(num2)
            End If
        Else
            Return value1.CompareTo(value2)
        End If

    End Function


    ''' <summary>
    ''' Accepts only text whose parsed Double, formatted back and trimmed of trailing zeros and
    ''' separators, equals the trimmed input. For example, "5" passes, while "05" becomes "5" and
    ''' fails.
    ''' </summary>
    Private Function ValX(ByVal value1 As String, <System.Runtime.InteropServices.Out> ByRef f1 As Double) As Boolean

        f1 = 0

        If String.IsNullOrEmpty(value1) Then
            Return False
        End If

        If IsNumeric(value1) = False Then
            Return False
        End If

        Try
            f1 = Convert.ToDouble(value1)

            Dim s As String = f1.ToString
            If s.Contains(StringTable.GetString105()) OrElse
                s.Contains(StringTable.GetString106()) _
            Then
                s = s.TrimEnd("0"c).TrimEnd("."c).TrimEnd(","c)
            End If
            If s = value1.Trim Then
                Return True
            End If

        Catch
            Return False
        End Try

        Return False

    End Function

End Class
End Namespace
