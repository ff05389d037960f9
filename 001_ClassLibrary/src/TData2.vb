' Provides value wrapper classes behind the TValue interface, so an integer, string, decimal,
' money amount, list or the composite entry and level types can be read and set through one
' untyped Value property plus ToNumber, ToString and GetTyp. TBaseData.SaveXML writes such an
' object with XmlSerializer under a root element named after its class. LoadXML reads that root
' name back to choose the matching nested type of TBaseData or TData2 before deserializing.
' Conversions a type cannot make throw, and Value properties that would return the object itself
' or throw are kept out of XML with XmlIgnore.
Imports System.IO.IsolatedStorage
Imports System.Xml.Serialization
Imports System.IO
Imports NLog

Public Class TData2
    Class TBaseData

        ''' <summary>
        ''' Uses the serializer for the runtime type, so a TValue holding a TMoney writes TMoney's
        ''' parts. FileMode.Create overwrites an existing file, and any error is only logged, so the
        ''' caller cannot tell from the call whether the file was written.
        ''' </summary>
        Public Shared Sub SaveXML(ByVal Value As TValue, ByVal filename As String)
            Try
                Dim serializer As XmlSerializer = New XmlSerializer(Value.GetType())

                Using fileStream As FileStream = New FileStream(filename, FileMode.Create)
                    serializer.Serialize(fileStream, Value)
                    fileStream.Close()
                End Using

            Catch ex As Exception
                LogManager.GetCurrentClassLogger.ErrorException("SaveXML", ex)


            End Try

        End Sub
        Public Shared Function LoadXML(ByVal filename As String) As TValue
            ' Unlike SaveXML, errors here reach the caller. FileMode.Open throws when the file
            ' does not exist.
            ' The root element names the value class that SaveXML wrote.
            Dim rootName As String
            Using reader As Xml.XmlReader = Xml.XmlReader.Create(filename)
                reader.MoveToContent()
                rootName = reader.LocalName
            End Using
            ' Types are matched by simple Name, so a root element TZwangEbene selects
            ' TData2.TZwangEbene; First throws when no nested type of either class has that name.
            Dim serializer As XmlSerializer = New XmlSerializer(GetType(TBaseData).GetNestedTypes().Concat(GetType(TData2).GetNestedTypes()).First(Function(t) t.Name = rootName))
            Dim loaded_class As TValue

            Using fileStream As FileStream = New FileStream(filename, FileMode.Open)
                ' DirectCast throws if the chosen type does not implement TValue.
                loaded_class = DirectCast(serializer.Deserialize(fileStream), TValue)
                fileStream.Close()
            End Using

            Return loaded_class
        End Function


        ''' <summary>
        ''' A list of TValue items that is itself a TValue but has no single scalar, so ToNumber and
        ''' ToString throw; ToString is an Overrides, so calls through an Object reference throw
        ''' too.
        ''' </summary>
        Public Class TList(Of T As TValue)
            Inherits List(Of T)
            Implements TValue

            Public Function ToNumber() As Decimal Implements TValue.ToNumber
                Throw New Exception("Can not convert TList to TNumber")

            End Function
            Public Overrides Function ToString() As String Implements TValue.ToString
                Throw New Exception("Can not convert TList to Tstring")
            End Function
            Public Function GetTyp() As String Implements TValue.GetTyp
                Return "list"
            End Function

            ''' <summary>
            ''' The list is its own value: Value gives the items added with Add, and setting it
            ''' replaces them.
            ''' </summary>
            Public Property Value Implements TValue.Value
                Get
                    Return Me
                End Get
                Set(value)
                    ' The new items are copied into a separate list before Clear, so assigning the
                    ' list to itself keeps its items. A value that is Nothing, is not IEnumerable
                    ' or holds items that are not T throws here, before anything is removed.
                    Dim items As List(Of T) = CType(value, IEnumerable).Cast(Of T).ToList
                    Clear()
                    AddRange(items)
                End Set
            End Property

        End Class
        Public Class TInteger
            Implements TValue

            Private m_Value As Long
            Public Function GetTyp() As String Implements TValue.GetTyp

                Return "integer"
            End Function
            Public Function ToNumber() As Decimal Implements TValue.ToNumber
                Return CDec(m_Value)

            End Function
            Public Overrides Function ToString() As String Implements TValue.ToString
                Return m_Value

            End Function

            Public Property Value Implements TValue.Value
                Get
                    Return m_Value

                End Get
                Set(value)
                    ' A value that CLng cannot convert throws, and the previous value stays.
                    m_Value = CLng(value)
                End Set
            End Property

        End Class
        Public Class TString
            Implements TValue

            ''' <summary>
            ''' Stays Nothing until Value is set, so ToString can return Nothing.
            ''' </summary>
            Private m_Value As String
            Public Function ToNumber() As Decimal Implements TValue.ToNumber
                Throw New Exception("Can not convert String to TNumber")

            End Function
            Public Overrides Function ToString() As String Implements TValue.ToString
                Return m_Value

            End Function
            Public Function GetTyp() As String Implements TValue.GetTyp
                Return "string"
            End Function

            Public Property Value Implements TValue.Value
                Get
                    Return m_Value

                End Get
                Set(value)
                    Try
                        ' CStr failures are swallowed, so an unconvertible value leaves the
                        ' previous string in place.
                        m_Value = CStr(value)
                    Catch ex As Exception

                    End Try


                End Set
            End Property
        End Class
        Public Class TNumber
            Implements TValue

            ''' <summary>
            ''' A Decimal cannot be Nothing, so the field starts at 0 and ToNumber on a fresh
            ''' TNumber returns 0.
            ''' </summary>
            Private m_Value As Decimal = Nothing
            Public Function ToNumber() As Decimal Implements TValue.ToNumber
                Return m_Value

            End Function
            Public Overrides Function ToString() As String Implements TValue.ToString
                Return m_Value

            End Function
            Public Function GetTyp() As String Implements TValue.GetTyp


                Return "number"
            End Function

            Public Property Value Implements TValue.Value
                Get
                    Return m_Value

                End Get
                Set(value)
                    m_Value = CDec(value)
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Has three parts: the original amount, a currency text and the SystemValue that ToNumber
        ''' returns. All three start as Nothing, so ToNumber and ToString throw a
        ''' NullReferenceException until the parts they read are set.
        ''' </summary>
        Public Class TMoney
            Implements TValue
            Public Property OriginalValue As TNumber
            Public Property Currency As TString
            Public Property SystemValue As TNumber

            Public Function GetTyp() As String Implements TValue.GetTyp
                Return "money"
            End Function
            Public Function ToNumber() As Decimal Implements TValue.ToNumber
                Return SystemValue.ToNumber

            End Function
            Public Overrides Function ToString() As String Implements TValue.ToString
                ' Only a slash separates the parts: OriginalValue 10, Currency "EUR" and
                ' SystemValue 11 give "10EUR/11".
                Return OriginalValue.ToString & Currency.ToString & "/" & SystemValue.ToString

            End Function

            ''' <summary>
            ''' Value returns the object itself, so it is left out of XML and the serializer writes
            ''' the three part properties instead.
            ''' </summary>
            <XmlIgnore()>
            Public Property Value Implements TValue.Value
                Get
                    Return Me

                End Get
                Set(value)
                    ' Parts are assigned in order. If a later part fails, the error reaches the
                    ' caller; the earlier parts keep their new values and the rest their old ones.
                    OriginalValue = CType(value.OriginalValue, TNumber)
                    Currency = CType(value.Currency, TString)
                    SystemValue = CType(value.SystemValue, TNumber)
                End Set
            End Property

        End Class
    End Class
    Interface TValue
        Property Value
        Function ToString() As String
        Function ToNumber() As Decimal
        Function GetTyp() As String
    End Interface

    Class TArticle
        Property PluNr As New TBaseData.TInteger
        Property Text As New TBaseData.TString
        Property Zwänge As New TBaseData.TList(Of TZwangEbene)

    End Class
    Class TZwangEntry
        Implements TValue
        Property PluNr As New TBaseData.TInteger
        Property Text As New TBaseData.TString

        Function GetTyp() As String Implements TValue.GetTyp
            Return "zwangentry"
        End Function

        Function ToNumber() As Decimal Implements TValue.ToNumber
            Throw New Exception("Can not convert " & GetTyp() & " to Number")
        End Function


        ''' <summary>
        ''' Shadows hides Object.ToString rather than overriding it. Calls through TValue throw, but
        ''' calls on an Object reference still use Object.ToString.
        ''' </summary>
        Shadows Function ToString() As String Implements TValue.ToString
            Throw New Exception("Can not convert " & GetTyp() & " to String")


        End Function

        ''' <summary>
        ''' Both accessors throw, so XmlIgnore keeps the serializer away from Value; PluNr and Text
        ''' are serialized instead.
        ''' </summary>
        <XmlIgnore()>
        Property Value Implements TValue.Value
            Get
                Throw New Exception("Can Not Get a single Value from " & GetTyp())
            End Get
            Set(value)
                Throw New Exception("Can Not set " & GetTyp() & " to a single Value ")
            End Set
        End Property
    End Class
    Class TZwangEbene
        Implements TValue


        Structure ContentStructure
            Public Level As TBaseData.TInteger

            Public Articles As TBaseData.TList(Of TZwangEntry)

            ''' <summary>
            ''' A VB structure cannot declare a parameterless constructor, so this one takes a flag
            ''' it ignores. Calling it is what creates Level and Articles; the default structure
            ''' value leaves both Nothing.
            ''' </summary>
            Sub New(ByVal DoesNotCare As Boolean)
                Level = New TBaseData.TInteger
                Articles = New TBaseData.TList(Of TZwangEntry)
            End Sub
        End Structure

        ''' <summary>
        ''' Content is a structure, so the Value getter hands out a copy, but that copy's Level and
        ''' Articles refer to the same objects as this field.
        ''' </summary>
        Public Content As New ContentStructure(True)

        Public Function GetTyp() As String Implements TValue.GetTyp
            Return "zwangebene"

        End Function

        Public Function ToNumber() As Decimal Implements TValue.ToNumber
            Throw New Exception("Can not convert " & GetTyp() & " to Number")

        End Function

        Public Overloads Function ToString() As String Implements TValue.ToString
            Throw New Exception("Can not convert " & GetTyp() & " to String")

        End Function

        <XmlIgnore()>
        Public Property Value Implements TValue.Value
            Get
                Return Content
            End Get
            Set(value)
                ' Any type other than ContentStructure throws, leaving Content unchanged; Nothing
                ' becomes a default ContentStructure whose Level and Articles are Nothing.
                Content = CType(value, ContentStructure)
            End Set
        End Property
    End Class

    Class test
        Dim art As New TArticle

        Sub b()
            Dim ze As TZwangEbene
            Dim ze1 As TZwangEntry = New TZwangEntry

            ze1.PluNr.Value = 200
            ze1.Text.Value = "Plu 200"
            ze = New TZwangEbene
            ze.Content.Level.Value = 1
            ze.Content.Articles.Add(ze1)
            art.PluNr.Value = 4711
            art.Text.Value = "Coca-Cola"


            TBaseData.SaveXML(ze, "zwang.xml")

        End Sub


    End Class
End Class
