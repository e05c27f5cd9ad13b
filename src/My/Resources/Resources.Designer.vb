Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()>  _
    Public Module Resources
        
        Private resourceMan As Global.System.Resources.ResourceManager
        
        Private resourceCulture As Global.System.Globalization.CultureInfo
        
        '''<summary>
        '''  この類で使われているキャッシュされた ResourceManager インスタンスを返します。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("mwar.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  すべてについて、現在のスレッドの CurrentUICulture プロパティーをオーバーライドします
        '''  現在のスレッドの CurrentUICulture プロパティをオーバーライドします。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''  System.Drawing.Bitmap 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property back() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("back", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  System.Drawing.Bitmap 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property chara() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("chara", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  System.Drawing.Bitmap 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property charam() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("charam", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_11() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_11", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_12() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_12", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_13() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_13", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_14() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_14", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_15() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_15", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_16() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_16", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_21() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_21", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_22() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_22", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_23() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_23", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_24() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_24", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_25() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_25", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_26() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_26", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_31() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_31", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_32() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_32", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_33() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_33", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_34() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_34", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_35() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_35", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_36() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_36", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_37() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_37", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_38() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_38", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_41() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_41", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_42() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_42", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Byte[] 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property FILE_43() As Byte()
            Get
                Dim obj As Object = ResourceManager.GetObject("FILE_43", resourceCulture)
                Return CType(obj,Byte())
            End Get
        End Property
        
        '''<summary>
        '''  System.Drawing.Bitmap 型のローカリズムされたリソースを検索します。
        '''</summary>
        Public ReadOnly Property font() As System.Drawing.Bitmap
            Get
                Dim obj As Object = ResourceManager.GetObject("font", resourceCulture)
                Return CType(obj,System.Drawing.Bitmap)
            End Get
        End Property
    End Module
End Namespace
