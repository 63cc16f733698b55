'=======================================================================
' STAND-IN for the outside VB6 support library VBLibrary, which no package registry serves.
' It holds only the members that CRFncAccessoDados calls, handing on to Microsoft.VisualBasic.
'=======================================================================
<AttributeUsage(AttributeTargets.Class)>
Public Class VB6ObjectAttribute
    Inherits Attribute
    Public ReadOnly ProgId As String
    Public Sub New(ByVal progId As String)
        Me.ProgId = progId
    End Sub
End Class

Public Module VB6Strings
    Public Function Len6(ByVal Expression As String) As Integer
        Return Len(Expression)
    End Function
    ' VB6 format codes as the callers use them: dd/mm/yyyy and yyyy/mm/dd (mm is the month on a
    ' date), ##0.00 on a number. Date or number text is converted before formatting.
    Public Function Format6(ByVal Expression As Object, ByVal Style As String,
                            ByVal DayOfWeek As FirstDayOfWeek, ByVal WeekOfYear As FirstWeekOfYear) As String
        If TypeOf Expression Is String AndAlso IsDate(Expression) Then
            Expression = CDate(Expression)
        ElseIf TypeOf Expression Is String AndAlso IsNumeric(Expression) Then
            Expression = CDbl(Expression)
        End If
        If TypeOf Expression Is Date Then Style = Style.Replace("m", "M")
        Return Format(Expression, Style)
    End Function
End Module

Public Module VB6Date
    Public Function CDate6(ByVal Expression As Object) As Date
        Return CDate(Expression)
    End Function
    Public Function DateAdd6(ByVal Interval As String, ByVal Number As Double, ByVal DateValue As Object) As Date
        Return DateAdd(Interval, Number, DateValue)
    End Function
    Public Function DateDiff6(ByVal Interval As String, ByVal Date1 As Object, ByVal Date2 As Object,
                              ByVal DayOfWeek As FirstDayOfWeek, ByVal WeekOfYear As FirstWeekOfYear) As Long
        Return DateDiff(Interval, Date1, Date2, DayOfWeek, WeekOfYear)
    End Function
End Module

Public Module VB6VariantMethods
    Public Function IsNull6(ByVal Expression As Object) As Boolean
        Return TypeOf Expression Is DBNull
    End Function
    Public Function IsDate6(ByVal Expression As Object) As Boolean
        Return IsDate(Expression)
    End Function
End Module

Public Module VB6Methods
    ' There is no message loop here: the thread yields instead.
    Public Sub DoEvents6()
        Threading.Thread.Yield()
    End Sub
End Module
