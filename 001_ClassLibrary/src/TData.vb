''' <summary>
''' Wraps a Long in a value object that answers conversion requests through the TDataElement
''' interface, so any element can be asked for a string, decimal, integer, date or boolean. TInteger
''' keeps the number in one private field, which the untyped Value property and both value
''' constructors fill. The As... methods derive their results from that field, except AsDateTime,
''' which always throws.
''' </summary>
Public Class TData
    Interface TDataElement
        Property Value
        Function AsString() As String
        Function AsNumber() As Decimal
        Function AsInteger() As Long
        Function AsDateTime() As DateTime
        Function AsBoolean() As Boolean
        Function GetKind() As String
    End Interface
    Public Class TBaseData
        Class TInteger
            Implements TDataElement
            Private m_Value As Long
            Public Property Value Implements TDataElement.Value
                Get
                    Return m_Value
                End Get
                Set(value)
                    ' Value is untyped, so CLng converts on set; a value CLng cannot convert
                    ' throws and the old number stays.
                    m_Value = CLng(value)
                End Set
            End Property
            Public Function GetKind() As String Implements TDataElement.GetKind
                Return "integer"
            End Function
            Public Function AsDateTime() As Date Implements TDataElement.AsDateTime
                Throw New Exception("Can not Convert " & GetKind() & " toDatetime")
            End Function
            Public Function AsInteger() As Long Implements TDataElement.AsInteger
                Return m_Value

            End Function
            Public Function AsNumber() As Decimal Implements TDataElement.AsNumber
                Return CDec(m_Value)

            End Function
            Public Function AsString() As String Implements TDataElement.AsString
                Return CStr(m_Value)


            End Function
            Public Function AsBoolean() As Boolean Implements TDataElement.AsBoolean
                AsBoolean = False
                ' Any nonzero number gives True, so -3 gives True and only 0 gives False.
                If (m_Value <> 0) Then AsBoolean = True
            End Function
            Sub New()
            End Sub
            Sub New(ByVal Value As Long)
                m_Value = Value
            End Sub
            Sub New(ByVal Value As TInteger)
                m_Value = CLng(Value.Value)
            End Sub
        End Class

    End Class
    Class Test
        Sub a()
            Dim tInt As New TBaseData.TInteger
        End Sub
    End Class

End Class
