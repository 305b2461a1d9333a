' Stand-in for the Crystal Reports runtime (CrystalDecisions.Shared): the value types that the page hands to the
' report engine. Only what src/Default.aspx.vb uses; the README names it.

Namespace CrystalDecisions.Shared

    ''' <summary>
    ''' Values print through Shown: dates as yyyy-MM-dd HH:mm:ss, all else in the invariant culture,
    ''' so 1.5 never shows as 1,5.
    ''' </summary>
    Public Enum OpenReportMethod
        OpenReportByTempCopy
    End Enum

    Public Enum ReportObjectKind
        SubreportObject
    End Enum

    Public Enum RangeBoundType
        ''' <summary>
        ''' The real enum also has exclusive and no-bound members.
        ''' </summary>
        BoundInclusive
    End Enum

    Public Enum ExportFormatType
        PortableDocFormat
        EditableRTF
        Excel
        ExcelRecord
        RichText
        WordForWindows
        CrystalReport
        ExcelWorkbook
        RPTR
    End Enum

    Public Class ConnectionInfo
        Public Property ServerName As String = ""
        Public Property DatabaseName As String = ""
        Public Property UserID As String = ""
        Public Property Password As String = ""
        Public Property IntegratedSecurity As Boolean
        Public Property AllowCustomConnection As Boolean
    End Class

    Public Class TableLogOnInfo
        Public Property ConnectionInfo As New ConnectionInfo
    End Class

    Public MustInherit Class ParameterValue
        Friend MustOverride Function Text() As String

        Protected Shared Function Shown(ByVal value As Object) As String
            If TypeOf value Is Date Then Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss")
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "{0}", value)
        End Function
    End Class

    Public Class ParameterDiscreteValue
        Inherits ParameterValue
        Public Property Value As Object

        Friend Overrides Function Text() As String
            Return Shown(Value)
        End Function
    End Class

    Public Class ParameterRangeValue
        Inherits ParameterValue
        Public Property StartValue As Object
        Public Property EndValue As Object
        Public Property LowerBoundType As RangeBoundType
        Public Property UpperBoundType As RangeBoundType

        Friend Overrides Function Text() As String
            Return Shown(StartValue) & ".." & Shown(EndValue)
        End Function
    End Class

    Public Class ParameterValues
        Inherits List(Of ParameterValue)
    End Class

End Namespace
