Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "17.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>  _
    Public Class strings
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("rg600.strings", GetType(strings).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Public Shared ReadOnly Property _0_05() As String
            Get
                Return ResourceManager.GetString("_0_05", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property _0_15() As String
            Get
                Return ResourceManager.GetString("_0_15", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property _0_25() As String
            Get
                Return ResourceManager.GetString("_0_25", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property _0_5() As String
            Get
                Return ResourceManager.GetString("_0_5", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property _100() As String
            Get
                Return ResourceManager.GetString("_100", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property _10MM_MV() As String
            Get
                Return ResourceManager.GetString("_10MM_MV", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property _150() As String
            Get
                Return ResourceManager.GetString("_150", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property _2_5MM_MV() As String
            Get
                Return ResourceManager.GetString("_2_5MM_MV", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property _20MM_MV() As String
            Get
                Return ResourceManager.GetString("_20MM_MV", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property _35() As String
            Get
                Return ResourceManager.GetString("_35", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property _45() As String
            Get
                Return ResourceManager.GetString("_45", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property _5MM_MV() As String
            Get
                Return ResourceManager.GetString("_5MM_MV", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property _75() As String
            Get
                Return ResourceManager.GetString("_75", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property age() As String
            Get
                Return ResourceManager.GetString("age", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property axis_measurement() As String
            Get
                Return ResourceManager.GetString("axis_measurement", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property axis_p_measurement() As String
            Get
                Return ResourceManager.GetString("axis_p_measurement", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property axis_qrs_measurement() As String
            Get
                Return ResourceManager.GetString("axis_qrs_measurement", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property axis_t_measurement() As String
            Get
                Return ResourceManager.GetString("axis_t_measurement", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property cancel() As String
            Get
                Return ResourceManager.GetString("cancel", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property diagnosis_minnesota() As String
            Get
                Return ResourceManager.GetString("diagnosis_minnesota", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property diagnosis_profesional() As String
            Get
                Return ResourceManager.GetString("diagnosis_profesional", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property diagnosis_profesional_print() As String
            Get
                Return ResourceManager.GetString("diagnosis_profesional_print", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property diagnosis_results() As String
            Get
                Return ResourceManager.GetString("diagnosis_results", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DISABLED() As String
            Get
                Return ResourceManager.GetString("DISABLED", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property downloading_diagnosis() As String
            Get
                Return ResourceManager.GetString("downloading_diagnosis", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property downloading_ecg_data() As String
            Get
                Return ResourceManager.GetString("downloading_ecg_data", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property downloading_ecg_description() As String
            Get
                Return ResourceManager.GetString("downloading_ecg_description", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property downloading_ecg_settings() As String
            Get
                Return ResourceManager.GetString("downloading_ecg_settings", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property downloading_measurements() As String
            Get
                Return ResourceManager.GetString("downloading_measurements", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property downloading_patient_info() As String
            Get
                Return ResourceManager.GetString("downloading_patient_info", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property downloading_record_info() As String
            Get
                Return ResourceManager.GetString("downloading_record_info", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ecg_description() As String
            Get
                Return ResourceManager.GetString("ecg_description", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ecg_report_title() As String
            Get
                Return ResourceManager.GetString("ecg_report_title", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ecg_settings() As String
            Get
                Return ResourceManager.GetString("ecg_settings", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ENABLED() As String
            Get
                Return ResourceManager.GetString("ENABLED", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FEMALE() As String
            Get
                Return ResourceManager.GetString("FEMALE", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property gender() As String
            Get
                Return ResourceManager.GetString("gender", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property handshake_communication_begins() As String
            Get
                Return ResourceManager.GetString("handshake_communication_begins", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property handshake_communication_ends() As String
            Get
                Return ResourceManager.GetString("handshake_communication_ends", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property height() As String
            Get
                Return ResourceManager.GetString("height", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property hr_measurement() As String
            Get
                Return ResourceManager.GetString("hr_measurement", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property limpiar_estudios() As String
            Get
                Return ResourceManager.GetString("limpiar_estudios", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property limpiar_log() As String
            Get
                Return ResourceManager.GetString("limpiar_log", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property log_busy_try_again() As String
            Get
                Return ResourceManager.GetString("log_busy_try_again", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property log_error() As String
            Get
                Return ResourceManager.GetString("log_error", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MALE() As String
            Get
                Return ResourceManager.GetString("MALE", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property menu_abrir_carpeta_log() As String
            Get
                Return ResourceManager.GetString("menu_abrir_carpeta_log", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property menu_comm() As String
            Get
                Return ResourceManager.GetString("menu_comm", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property menu_editar_estudio() As String
            Get
                Return ResourceManager.GetString("menu_editar_estudio", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property menu_exportar_log() As String
            Get
                Return ResourceManager.GetString("menu_exportar_log", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property menu_file() As String
            Get
                Return ResourceManager.GetString("menu_file", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property menu_importar_log() As String
            Get
                Return ResourceManager.GetString("menu_importar_log", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property menu_imprimir() As String
            Get
                Return ResourceManager.GetString("menu_imprimir", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property menu_port_close() As String
            Get
                Return ResourceManager.GetString("menu_port_close", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property menu_port_open() As String
            Get
                Return ResourceManager.GetString("menu_port_open", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property menu_ports() As String
            Get
                Return ResourceManager.GetString("menu_ports", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property menu_ports_no_ports() As String
            Get
                Return ResourceManager.GetString("menu_ports_no_ports", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property menu_ports_refresh() As String
            Get
                Return ResourceManager.GetString("menu_ports_refresh", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property menu_quit() As String
            Get
                Return ResourceManager.GetString("menu_quit", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property name() As String
            Get
                Return ResourceManager.GetString("name", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property nombre_paciente() As String
            Get
                Return ResourceManager.GetString("nombre_paciente", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ok() As String
            Get
                Return ResourceManager.GetString("ok", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property p_measurement() As String
            Get
                Return ResourceManager.GetString("p_measurement", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property patient_id() As String
            Get
                Return ResourceManager.GetString("patient_id", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property patient_info() As String
            Get
                Return ResourceManager.GetString("patient_info", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property pr_measurement() As String
            Get
                Return ResourceManager.GetString("pr_measurement", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property print_page_number() As String
            Get
                Return ResourceManager.GetString("print_page_number", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property qrs_measurement() As String
            Get
                Return ResourceManager.GetString("qrs_measurement", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property qt_measurement() As String
            Get
                Return ResourceManager.GetString("qt_measurement", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property qtc_measurement() As String
            Get
                Return ResourceManager.GetString("qtc_measurement", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property record_info() As String
            Get
                Return ResourceManager.GetString("record_info", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property rv5_measurement() As String
            Get
                Return ResourceManager.GetString("rv5_measurement", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property rv6_measurement() As String
            Get
                Return ResourceManager.GetString("rv6_measurement", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property study_date() As String
            Get
                Return ResourceManager.GetString("study_date", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property study_id() As String
            Get
                Return ResourceManager.GetString("study_id", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property sv1_measurement() As String
            Get
                Return ResourceManager.GetString("sv1_measurement", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property sv1_rv5_measurement() As String
            Get
                Return ResourceManager.GetString("sv1_rv5_measurement", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property sv2_measurement() As String
            Get
                Return ResourceManager.GetString("sv2_measurement", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property txt_files_filter() As String
            Get
                Return ResourceManager.GetString("txt_files_filter", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UNDEFINED() As String
            Get
                Return ResourceManager.GetString("UNDEFINED", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property weight() As String
            Get
                Return ResourceManager.GetString("weight", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property years() As String
            Get
                Return ResourceManager.GetString("years", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
