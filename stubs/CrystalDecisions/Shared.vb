' Stand-in for the Crystal Reports engine (CrystalDecisions.Shared), which is not available on this
' machine. Only the types and members that cViewCLASS/src calls; the engine is in Engine.vb.

Namespace CrystalDecisions.Shared

    Public Enum ExportFormatType
        CrystalReport
        RichText
        WordForWindows
        PortableDocFormat
        Excel
        ExcelRecord
        HTML32
        HTML40
        Text
        CharacterSeparatedValues
        TabSeperatedText
    End Enum

    Public Enum ExportDestinationType
        DiskFile
    End Enum

    Public Enum PaperOrientation
        DefaultPaperOrientation
        Portrait
        Landscape
    End Enum

    Public Enum ParameterValueKind
        StringParameter
        NumberParameter
        DateParameter
        DateTimeParameter
        TimeParameter
    End Enum

    Public Enum DiscreteOrRangeKind
        DiscreteValue
        RangeValue
    End Enum

    Public Enum ParameterType
        ReportParameter
        StoreProcedureParameter
    End Enum

    Public Enum ReportObjectKind
        SubreportObject
    End Enum

    ''' <summary>The connection of one or more tables; the same object is listed in DataSourceConnections.</summary>
    Public Class ConnectionInfo
        ''' <summary>
        ''' These are public fields in this stub, whereas the library's ConnectionInfo exposes
        ''' ServerName, DatabaseName, UserID and Password as properties, so a lookup by property
        ''' name finds none of them here.
        ''' </summary>
        Public ServerName As String = ""
        Public DatabaseName As String = ""
        Public UserID As String = ""
        Public Password As String = ""
        Public Type As String = ""

        Public Sub SetConnection(ByVal server As String, ByVal database As String, ByVal user As String, ByVal pwd As String)
            ServerName = server : DatabaseName = database
            SetLogon(user, pwd)
        End Sub

        Public Sub SetLogon(ByVal user As String, ByVal pwd As String)
            UserID = user : Password = pwd
        End Sub

        Friend Function Copy() As ConnectionInfo
            Return CType(MemberwiseClone(), ConnectionInfo)
        End Function
    End Class

    Public Class TableLogOnInfo
        Public ConnectionInfo As New ConnectionInfo
    End Class

    Public Class TableLogOnInfos
        Inherits List(Of TableLogOnInfo)
    End Class

    Public MustInherit Class ParameterValue
    End Class

    Public Class ParameterDiscreteValue
        Inherits ParameterValue
        Public Value As Object
    End Class

    Public Class ParameterRangeValue
        Inherits ParameterValue
        Public StartValue As Object
        Public EndValue As Object
    End Class

    Public Class ParameterValues
        Inherits List(Of ParameterValue)
        ''' <summary>Set for an optional prompt that is deliberately left without a value.</summary>
        Public IsNoValue As Boolean
    End Class

    Public Class DiskFileDestinationOptions
        Public DiskFileName As String = ""
    End Class

    Public Class HTMLFormatOptions
        Public HTMLFileName As String = ""
        Public HTMLBaseFolderName As String = ""
        Public HTMLEnableSeparatedPages As Boolean
        Public HTMLHasPageNavigator As Boolean
        ''' <summary>Filled by Export with the page count of the rendering.</summary>
        Public LastPageNumber As Integer
    End Class

    Public Class ExportOptions
        Public ExportDestinationType As ExportDestinationType = ExportDestinationType.DiskFile
        Public ExportFormatType As ExportFormatType = ExportFormatType.CrystalReport
        Public DestinationOptions As Object
        Public FormatOptions As Object
    End Class

    Public Class ReportPageRequestContext
    End Class

End Namespace
