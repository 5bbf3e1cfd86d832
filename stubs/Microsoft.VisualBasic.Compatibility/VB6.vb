'------------------------------------------------------------------------------------------
'  STAND-IN for the VB6 compatibility library (Microsoft.VisualBasic.Compatibility), which
'  is not to be had here. It holds only the members that TheSweeper calls: VB6.Format (as
'  TimeInMS uses it), VB6.FixedLengthString (New(n), Value) and VB6.Support.CopyArray.
'------------------------------------------------------------------------------------------
Namespace VB6

    Public Module Support

        ' Formats a value with a VB6 style format string. For dates VB6 writes the month as "m"
        ' and the minute as "n", which .NET writes as "M" and "m"; numbers take the same string.
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            If TypeOf Expression Is Date Then
                Style = Style.Replace("m", "M").Replace("n", "m")
            End If
            Format = Strings.Format(Expression, Style)
        End Function

        ' Returns a copy of the array, so the caller gets an array of the source's size.
        Public Function CopyArray(ByVal Source As System.Array) As System.Array
            If Source Is Nothing Then Return Nothing
            CopyArray = CType(Source.Clone(), System.Array)
        End Function

    End Module

    ' A string that always holds exactly MaxChars characters: a shorter value is padded with
    ' spaces and a longer one is cut.
    Public Class FixedLengthString
        Private m_MaxChars As Integer
        Private m_Value As String

        Public Sub New(ByVal MaxChars As Integer)
            m_MaxChars = MaxChars
            Value = ""
        End Sub

        Public Property Value() As String
            Get
                Return m_Value
            End Get
            Set(ByVal NewValue As String)
                m_Value = Left(NewValue & Space(m_MaxChars), m_MaxChars)
            End Set
        End Property
    End Class

End Namespace
