''' <summary>
''' Holds the program's settings: display language, serial port, ECG layout and speed, and per-user
''' folder paths. It saves and loads them as an XML document through the configurationFile base.
''' Only the public read/write properties without XmlIgnore reach the file, which here means idioma
''' and serial_port. The folder paths stay empty until toDefault computes and creates them.
''' </summary>
<Serializable, System.Xml.Serialization.XmlRootAttribute("appConfig", Namespace:="", IsNullable:=False)>
Public Class applicationConfig
    Inherits configurationFile(Of applicationConfig)

    ''' <summary>
    ''' The idioma setter turns any value other than Spanish or English, LANGUAGE_LAST included,
    ''' into English.
    ''' </summary>
    Public Enum languages_enum
        LANGUAGE_SPANISH
        LANGUAGE_ENGLISH
        LANGUAGE_LAST
    End Enum
    Private _appDataPath As String = ""
    Private _cfgPath As String = ""
    Private _logPath As String = ""
    ''' <summary>
    ''' Set on the field, not through the property, so constructing the object does not call
    ''' loc.cambiarIdioma.
    ''' </summary>
    Private _idioma As languages_enum = languages_enum.LANGUAGE_SPANISH

    Private _serial_port As String
    Private _ecg_presentation As ecg.ecg_presentation.ecg_presentations
    Private _ecg_measurement_presentation As ecg.ecg_presentation.ecg_presentations
    Private _ecg_speed As ecg.ecg_speed.ecg_speeds
    ' constructor:
    '-------------
    Public Sub New()
        ' These defaults go through the setters; the three ECG values are XmlIgnore, so they are
        ' never written to or read from the file.
        serial_port = "COM1"
        ecg_presentation = ecg.ecg_presentation.ecg_presentations.ecg_presentation_6x1
        ecg_measurement_presentation = ecg.ecg_presentation.ecg_presentations.ecg_presentation_6x1__V1_V6
        ecg_speed = ecg.ecg_speed.ecg_speeds.ECG_SPEED_25MM
    End Sub
    ''' <summary>
    ''' appDataPath is one folder above CurrentUserApplicationData: GetFullPath resolves the
    ''' trailing "..\" into a plain parent path.
    ''' </summary>
    Public Sub toDefault()
        ' config default values, file not found or whatever:
        '=====================================================
        _appDataPath = IO.Path.GetFullPath(IO.Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, "..\"))

        If Not IO.Directory.Exists(appDataPath) Then
            Dim di As IO.DirectoryInfo = IO.Directory.CreateDirectory(appDataPath)
        End If
        ' cfgPath and logPath end in a backslash and are built from appDataPath, so toDefault must
        ' run before anything combines file names with them.
        _cfgPath = IO.Path.Combine(appDataPath, "cfg\")
        If Not IO.Directory.Exists(cfgPath) Then
            Dim di As IO.DirectoryInfo = IO.Directory.CreateDirectory(cfgPath)
        End If
        _logPath = IO.Path.Combine(appDataPath, "log\")
        If Not IO.Directory.Exists(logPath) Then
            IO.Directory.CreateDirectory(logPath)
        End If

    End Sub
    Public Sub checkConfig()
    End Sub
    Public Function saveToFile(ByVal filename As String) As Boolean
        Return toFile(Me, filename, objectXmlSerializer.SerializedFormat.Document)
    End Function
    ''' <summary>
    ''' Returns False if the file is missing or cannot be deserialized; on success the loaded values
    ''' are copied onto this same instance.
    ''' </summary>
    Public Function readFromFile(ByVal filename As String) As Boolean
        Return fromFile(Me, filename, objectXmlSerializer.SerializedFormat.Document)
    End Function
#Region "Properties"
    <Xml.Serialization.XmlIgnoreAttribute()>
    Public ReadOnly Property appDataPath As String
        Get
            Return _appDataPath
        End Get
    End Property
    <Xml.Serialization.XmlIgnoreAttribute()>
    Public ReadOnly Property cfgPath As String
        Get
            Return _cfgPath
        End Get
    End Property
    <Xml.Serialization.XmlIgnoreAttribute()>
    Public ReadOnly Property logPath As String
        Get
            Return _logPath
        End Get
    End Property
    ''' <summary>
    ''' Deserialization also assigns this property, so loading a file calls loc.cambiarIdioma and
    ''' switches the UI language.
    ''' </summary>
    Public Property idioma As languages_enum
        Get
            Return _idioma
        End Get
        Set(value As languages_enum)
            _idioma = value
            Select Case _idioma
                Case languages_enum.LANGUAGE_SPANISH
                    loc.cambiarIdioma("es")
                Case languages_enum.LANGUAGE_ENGLISH
                    loc.cambiarIdioma("en")
                ' Example: LANGUAGE_LAST (value 2) is stored as LANGUAGE_ENGLISH and "en" is
                ' applied.
                Case Else
                    _idioma = languages_enum.LANGUAGE_ENGLISH
                    loc.cambiarIdioma("en")
            End Select

        End Set
    End Property

    ''' <summary>
    ''' Any string is kept as is, with no check that the port exists.
    ''' </summary>
    Public Property serial_port As String
        Get
            Return _serial_port
        End Get
        Set(value As String)
            _serial_port = value
        End Set
    End Property
    <Xml.Serialization.XmlIgnore()>
    Public Property ecg_presentation As ecg.ecg_presentation.ecg_presentations
        Get
            Return _ecg_presentation
        End Get
        Set(value As ecg.ecg_presentation.ecg_presentations)
            _ecg_presentation = value
        End Set
    End Property
    <Xml.Serialization.XmlIgnore()>
    Public Property ecg_measurement_presentation As ecg.ecg_presentation.ecg_presentations
        Get
            Return _ecg_measurement_presentation
        End Get
        Set(value As ecg.ecg_presentation.ecg_presentations)
            _ecg_measurement_presentation = value
        End Set
    End Property
    <Xml.Serialization.XmlIgnore()>
    Public Property ecg_speed As ecg.ecg_speed.ecg_speeds
        Get
            Return _ecg_speed
        End Get
        Set(value As ecg.ecg_speed.ecg_speeds)
            _ecg_speed = value
        End Set
    End Property
#End Region
End Class
