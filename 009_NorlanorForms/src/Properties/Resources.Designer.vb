Option Strict On
Option Explicit On

Imports System

Namespace Properties
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class Resources
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '<summary>
        '  Returns the cached ResourceManager instance used by this class.
        '</summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Norlanor.Forms.Properties.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '<summary>
        '  Overrides the current thread's CurrentUICulture property for all
        '  resource lookups using this strongly typed resource class.
        '</summary>
        <System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_back_48_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_back_48_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_back_64_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_back_64_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_back_80_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_back_80_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_caps_48_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_caps_48_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_caps_64_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_caps_64_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_caps_80_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_caps_80_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_close_48_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_close_48_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_close_64_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_close_64_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_close_80_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_close_80_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_enter_48_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_enter_48_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_enter_64_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_enter_64_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_enter_80_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_enter_80_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_key_128_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_key_128_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_key_160_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_key_160_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_key_48_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_key_48_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_key_64_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_key_64_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_key_80_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_key_80_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_key_96_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_key_96_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_left_48_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_left_48_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_left_64_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_left_64_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_left_80_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_left_80_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_right_48_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_right_48_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_right_64_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_right_64_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_alpha_right_80_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_alpha_right_80_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_datetime_back_64_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_datetime_back_64_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_datetime_back_96_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_datetime_back_96_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_datetime_close_64_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_datetime_close_64_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_datetime_close_96_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_datetime_close_96_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_datetime_enter_64_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_datetime_enter_64_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_datetime_enter_96_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_datetime_enter_96_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_datetime_minus_64_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_datetime_minus_64_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_datetime_minus_96_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_datetime_minus_96_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_datetime_plus_64_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_datetime_plus_64_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_datetime_plus_96_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_datetime_plus_96_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_datetime_today_64_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_datetime_today_64_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_datetime_today_96_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_datetime_today_96_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_back_106_70() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_back_106_70", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_back_133_43() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_back_133_43", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_back_80_70() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_back_80_70", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_close_106_70() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_close_106_70", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_close_133_43() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_close_133_43", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_close_80_70() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_close_80_70", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_enter_106_70() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_enter_106_70", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_enter_133_43() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_enter_133_43", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_enter_80_70() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_enter_80_70", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_key_106_70() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_key_106_70", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_key_133_43() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_key_133_43", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_key_80_70() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_key_80_70", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_left_106_70() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_left_106_70", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_left_133_43() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_left_133_43", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_left_80_70() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_left_80_70", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_right_106_70() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_right_106_70", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_right_133_43() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_right_133_43", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property btn_num_right_80_70() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("btn_num_right_80_70", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property downarrow_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("downarrow_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property filter_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("filter_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property filter_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("filter_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property filter_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("filter_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property filter_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("filter_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_160_96() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_160_96", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_64_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_64_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_96_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_96_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_alpha_32_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_alpha_32_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_alpha_48_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_alpha_48_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_alpha_80_96() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_alpha_80_96", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_back_32_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_back_32_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_back_48_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_back_48_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_back_80_96() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_back_80_96", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_left_32_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_left_32_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_left_48_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_left_48_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_left_80_96() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_left_80_96", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_right_32_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_right_32_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_right_48_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_right_48_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_right_80_96() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_right_80_96", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_round_160_96() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_round_160_96", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_round_64_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_round_64_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_round_96_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_round_96_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_shift_32_96() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_shift_32_96", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_shift_48_96() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_shift_48_96", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property keyboard_black_shift_80_192() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("keyboard_black_shift_80_192", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property leftarrow_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("leftarrow_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property rightarrow_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("rightarrow_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property search_16() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_16", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property search_24() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_24", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property search_32() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_32", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property search_48() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("search_48", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property select_bubble() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("select_bubble", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property selected_overlay_64_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("selected_overlay_64_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property uparrow_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("uparrow_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property zoom_in_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("zoom_in_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '<summary>
        '  Looks up a localized resource of type System.Drawing.Bitmap.
        '</summary>
        Friend Shared ReadOnly Property zoom_out_64() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("zoom_out_64", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Class
End Namespace
