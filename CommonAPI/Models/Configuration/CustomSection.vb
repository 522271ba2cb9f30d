Imports System.Configuration

Namespace Models.Configuration
    ''' <summary>
    ''' Configuration section with three attributes: fileName (required), maxUsers and maxIdleTime,
    ''' served through a collection shared by all instances.
    ''' </summary>
    Public NotInheritable Class CustomSection
        Inherits ConfigurationSection
        Private Shared _Properties As ConfigurationPropertyCollection
        Private Shared ReadOnly _FileName As _
                ConfigurationProperty = New ConfigurationProperty(
            "fileName", GetType(String), "default.txt", Nothing,
            New StringValidator(1, 60, " ~!@#$%^&*()[]{}/;'""|\"),
            ConfigurationPropertyOptions.IsRequired)

        ''' <summary>
        ''' Optional attribute; it falls back to 1000 when absent.
        ''' </summary>
        Private Shared ReadOnly _MaxUsers As _
            ConfigurationProperty = New ConfigurationProperty(
            "maxUsers", GetType(Long), 1000L, Nothing,
            New LongValidator(1, 1000000, False), ConfigurationPropertyOptions.None)

        Private Shared ReadOnly _MaxIdleTime As _
               ConfigurationProperty = New ConfigurationProperty(
                "maxIdleTime", GetType(TimeSpan),
                TimeSpan.FromMinutes(5), Nothing,
                New TimeSpanValidator(TimeSpan.FromSeconds(30), TimeSpan.FromHours(5), False),
                ConfigurationPropertyOptions.IsRequired)
        Property Settings As KeyValueConfigurationCollection
        Public Sub New()
            ' Each new instance replaces the shared collection, so Properties returns the one
            ' built by the latest constructor.
            _Properties = New ConfigurationPropertyCollection()

            _Properties.Add(_FileName)
            _Properties.Add(_MaxUsers)
            _Properties.Add(_MaxIdleTime)
        End Sub

        Protected Overrides ReadOnly Property Properties() As _
            ConfigurationPropertyCollection
            Get
                Return _Properties
            End Get
        End Property


        ''' <summary>
        ''' Must be 1 to 60 characters, with no space and none of the listed symbols.
        ''' </summary>
        <StringValidator(InvalidCharacters:=" ~!@#$%^&*()[]{}/;'""|\",
            MinLength:=1, MaxLength:=60)>
        Public Property FileName() As String
            Get
                Return CStr(Me("fileName"))
            End Get
            Set(ByVal value As String)
                Me("fileName") = value
            End Set
        End Property

        ''' <summary>
        ''' Inclusive range 1 to 1,000,000.
        ''' </summary>
        <LongValidator(MinValue:=1, MaxValue:=1000000, ExcludeRange:=False)>
        Public Property MaxUsers() As Long
            Get
                Return CLng(Me("maxUsers"))
            End Get
            Set(ByVal value As Long)
                Me("maxUsers") = value
            End Set
        End Property
        ''' <summary>
        ''' Inclusive range 30 seconds to 5 hours.
        ''' </summary>
        <TimeSpanValidator(MinValueString:="0:0:30",
             MaxValueString:="5:00:0", ExcludeRange:=False)>
        Public Property MaxIdleTime() As TimeSpan
            Get
                Return CType(Me("maxIdleTime"), TimeSpan)
            End Get
            Set(ByVal value As TimeSpan)
                Me("maxIdleTime") = value
            End Set
        End Property

    End Class
End Namespace
