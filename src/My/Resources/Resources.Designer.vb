Option Strict On
Option Explicit On


Namespace My.Resources

    '''<summary>
    '''  ローカライズされた文字列などを検索するための、厳密に型指定されたリソース クラスです。
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  このクラスで使用されているキャッシュされた ResourceManager インスタンスを返します。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Practice.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  現在のスレッドの CurrentUICulture プロパティをオーバーライドします。
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property

        Friend ReadOnly Property AboutLicenseRes0() As String
            Get
                Return ResourceManager.GetString("AboutLicenseRes0", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AboutLicenseRes1() As String
            Get
                Return ResourceManager.GetString("AboutLicenseRes1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AboutLicenseRes2() As String
            Get
                Return ResourceManager.GetString("AboutLicenseRes2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AboutLicenseResM1() As String
            Get
                Return ResourceManager.GetString("AboutLicenseResM1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property AboutString1() As String
            Get
                Return ResourceManager.GetString("AboutString1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConfigString1() As String
            Get
                Return ResourceManager.GetString("ConfigString1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConfigString2() As String
            Get
                Return ResourceManager.GetString("ConfigString2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConfigString3() As String
            Get
                Return ResourceManager.GetString("ConfigString3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConfigString4() As String
            Get
                Return ResourceManager.GetString("ConfigString4", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConfigString5() As String
            Get
                Return ResourceManager.GetString("ConfigString5", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property ConfigString6() As String
            Get
                Return ResourceManager.GetString("ConfigString6", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LapDeleteString1() As String
            Get
                Return ResourceManager.GetString("LapDeleteString1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property LapDeleteString2() As String
            Get
                Return ResourceManager.GetString("LapDeleteString2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainString1() As String
            Get
                Return ResourceManager.GetString("MainString1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainString10() As String
            Get
                Return ResourceManager.GetString("MainString10", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainString11() As String
            Get
                Return ResourceManager.GetString("MainString11", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainString12() As String
            Get
                Return ResourceManager.GetString("MainString12", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainString13() As String
            Get
                Return ResourceManager.GetString("MainString13", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainString14() As String
            Get
                Return ResourceManager.GetString("MainString14", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainString15() As String
            Get
                Return ResourceManager.GetString("MainString15", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainString16() As String
            Get
                Return ResourceManager.GetString("MainString16", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainString2() As String
            Get
                Return ResourceManager.GetString("MainString2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainString3() As String
            Get
                Return ResourceManager.GetString("MainString3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainString4() As String
            Get
                Return ResourceManager.GetString("MainString4", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainString5() As String
            Get
                Return ResourceManager.GetString("MainString5", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainString6() As String
            Get
                Return ResourceManager.GetString("MainString6", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainString7() As String
            Get
                Return ResourceManager.GetString("MainString7", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainString8() As String
            Get
                Return ResourceManager.GetString("MainString8", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property MainString9() As String
            Get
                Return ResourceManager.GetString("MainString9", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SQLiteString1() As String
            Get
                Return ResourceManager.GetString("SQLiteString1", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SQLiteString2() As String
            Get
                Return ResourceManager.GetString("SQLiteString2", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property SQLiteString3() As String
            Get
                Return ResourceManager.GetString("SQLiteString3", resourceCulture)
            End Get
        End Property

        Friend ReadOnly Property TPString1() As String
            Get
                Return ResourceManager.GetString("TPString1", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
