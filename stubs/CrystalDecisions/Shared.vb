' Stand-in for the Crystal Reports runtime (plain text rendering), written for this project.
' Namespace CrystalDecisions.Shared: the value types, enums, parameter values and connection
' descriptions TCrystalWindow uses. See Engine.vb for the stand-in report format.

Namespace CrystalDecisions.Shared

    ''' <summary>Value type of a report field or parameter, as named in a stand-in .rpt file.</summary>
    Public Enum FieldValueType
        BooleanField
        NumberField
        Int32sField
        DateTimeField
        StringField
        PersistentMemoField
    End Enum

    ''' <summary>Export formats; the stand-in writes the same plain text for each.</summary>
    Public Enum ExportFormatType
        PortableDocFormat
        RichText
        Excel
        WordForWindows
    End Enum

    Public Enum PaperOrientation
        DefaultPaperOrientation
    End Enum

    Public Enum PaperSize
        DefaultPaperSize
    End Enum

    Public Enum PaperSource
        Auto
    End Enum

    Public Enum PrinterDuplex
        [Default]
    End Enum

    Public Enum ConnectionInfoType
        SQL
    End Enum

    ''' <summary>Named values (connection attributes); Set adds or replaces a value.</summary>
    Public Class NameValueSet
        Private ReadOnly m_Values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Public Sub [Set](ByVal name As String, ByVal value As Object)
            m_Values(name) = value
        End Sub

        Public Sub Clear()
            m_Values.Clear()
        End Sub
    End Class

    Public Class DbConnectionAttributes
        Public Property Collection As New NameValueSet
    End Class

    ''' <summary>Where a table reads its rows from: a SQL Server reached through SqlClient.</summary>
    Public Class ConnectionInfo
        Public Property ServerName As String = ""
        Public Property DatabaseName As String = ""
        Public Property UserID As String = ""
        Public Property Password As String = ""
        Public Property Type As ConnectionInfoType = ConnectionInfoType.SQL
        Public Property AllowCustomConnection As Boolean
        Public Property LogonProperties As New NameValueSet
        Public Property Attributes As New DbConnectionAttributes
    End Class

    Public Class TableLogOnInfo
        Public Property ConnectionInfo As New ConnectionInfo
    End Class

    Public MustInherit Class ParameterValue
    End Class

    Public Class ParameterDiscreteValue
        Inherits ParameterValue
        Implements ICloneable

        Public Property Value As Object

        Public Function Clone() As Object Implements ICloneable.Clone
            Return New ParameterDiscreteValue With {.Value = Me.Value}
        End Function
    End Class

    Public Class ParameterValues
        Inherits System.Collections.ObjectModel.Collection(Of ParameterValue)
    End Class

    ''' <summary>A parameter with its current values, as the report and the viewer hand them on.</summary>
    Public Class ParameterField
        Public Property Name As String = ""
        Public Property CurrentValues As New ParameterValues
        Public Property HasCurrentValue As Boolean
    End Class

    Public Class ParameterFields
        Inherits System.Collections.ObjectModel.Collection(Of ParameterField)
    End Class

End Namespace
