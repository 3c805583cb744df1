Option Strict On
Option Explicit On

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("ecg.strings", GetType(strings).Assembly)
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
        
        '''<summary>
        '''  Looks up a localized string similar to x0.25.
        '''</summary>
        Public Shared ReadOnly Property ECG_GAIN_X0_25() As String
            Get
                Return ResourceManager.GetString("ECG_GAIN_X0_25", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to x0.5.
        '''</summary>
        Public Shared ReadOnly Property ECG_GAIN_X0_5() As String
            Get
                Return ResourceManager.GetString("ECG_GAIN_X0_5", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to x1.
        '''</summary>
        Public Shared ReadOnly Property ECG_GAIN_X1() As String
            Get
                Return ResourceManager.GetString("ECG_GAIN_X1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to x2.
        '''</summary>
        Public Shared ReadOnly Property ECG_GAIN_X2() As String
            Get
                Return ResourceManager.GetString("ECG_GAIN_X2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to x4.
        '''</summary>
        Public Shared ReadOnly Property ECG_GAIN_X4() As String
            Get
                Return ResourceManager.GetString("ECG_GAIN_X4", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to AVF.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_AVF() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_AVF", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to AVF.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_AVF_ANALYSIS() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_AVF_ANALYSIS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to AVL.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_AVL() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_AVL", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to AVL.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_AVL_ANALYSIS() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_AVL_ANALYSIS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to AVR.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_AVR() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_AVR", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to AVR.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_AVR_ANALYSIS() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_AVR_ANALYSIS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to AVR+AVF.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_AVR_AVF() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_AVR_AVF", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to I.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_I() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_I", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to I.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_I_ANALYSIS() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_I_ANALYSIS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to I+AVF+V1-V6.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_I_AVF_V1_V6() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_I_AVF_V1_V6", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to I+II.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_I_II_DEBUG() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_I_II_DEBUG", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to I+III.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_I_III() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_I_III", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to I+III+AVR+AVF.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_I_III_AVR_AVF() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_I_III_AVR_AVF", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to I+V6.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_I_V6() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_I_V6", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to II.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_II() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_II", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to II.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_II_ANALYSIS() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_II_ANALYSIS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to III.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_III() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_III", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to III.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_III_ANALYSIS() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_III_ANALYSIS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to V1.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_V1() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_V1", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to V1.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_V1_ANALYSIS() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_V1_ANALYSIS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to V2.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_V2() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_V2", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to V2.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_V2_ANALYSIS() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_V2_ANALYSIS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to V3.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_V3() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_V3", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to V3.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_V3_ANALYSIS() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_V3_ANALYSIS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to V4.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_V4() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_V4", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to V4.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_V4_ANALYSIS() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_V4_ANALYSIS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to V5.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_V5() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_V5", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to V5.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_V5_ANALYSIS() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_V5_ANALYSIS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to V6.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_V6() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_V6", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to V6.
        '''</summary>
        Public Shared ReadOnly Property ECG_PRESENTATION_V6_ANALYSIS() As String
            Get
                Return ResourceManager.GetString("ECG_PRESENTATION_V6_ANALYSIS", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 100mm/s.
        '''</summary>
        Public Shared ReadOnly Property ECG_SPEED_100MM() As String
            Get
                Return ResourceManager.GetString("ECG_SPEED_100MM", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 12.5mm/s.
        '''</summary>
        Public Shared ReadOnly Property ECG_SPEED_12_5MM() As String
            Get
                Return ResourceManager.GetString("ECG_SPEED_12_5MM", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 200mm/s.
        '''</summary>
        Public Shared ReadOnly Property ECG_SPEED_200MM() As String
            Get
                Return ResourceManager.GetString("ECG_SPEED_200MM", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 25mm/s.
        '''</summary>
        Public Shared ReadOnly Property ECG_SPEED_25MM() As String
            Get
                Return ResourceManager.GetString("ECG_SPEED_25MM", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''  Looks up a localized string similar to 50mm/s.
        '''</summary>
        Public Shared ReadOnly Property ECG_SPEED_50MM() As String
            Get
                Return ResourceManager.GetString("ECG_SPEED_50MM", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
