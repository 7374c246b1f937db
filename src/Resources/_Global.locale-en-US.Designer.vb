Option Strict On
Option Explicit On


Namespace Resources
    
    '''<summary>
    '''A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Web.Application.StronglyTypedResourceProxyBuilder", "12.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Class _Global
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")> _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("Resources.Global", Global.System.Reflection.Assembly.Load("App_GlobalResources"))
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''Overrides the current thread's CurrentUICulture property for all
        '''resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set(ByVal value As Global.System.Globalization.CultureInfo)
                resourceCulture = value
            End Set
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Success: Password Changed and Account Unlocked..
        '''</summary>
        Friend Shared ReadOnly Property Gbl001s() As String
            Get
                Return ResourceManager.GetString("Gbl001s", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Password Changed Successfully.
        '''</summary>
        Friend Shared ReadOnly Property Gbl002s() As String
            Get
                Return ResourceManager.GetString("Gbl002s", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Account Unlocked.
        '''</summary>
        Friend Shared ReadOnly Property Gbl003s() As String
            Get
                Return ResourceManager.GetString("Gbl003s", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Your account has been unlocked.
        '''</summary>
        Friend Shared ReadOnly Property Gbl004s() As String
            Get
                Return ResourceManager.GetString("Gbl004s", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Fail: Old password recently used, pick a new one.
        '''</summary>
        Friend Shared ReadOnly Property Gbl005f() As String
            Get
                Return ResourceManager.GetString("Gbl005f", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Reset password been emailed to {0}.
        '''</summary>
        Friend Shared ReadOnly Property Gbl006s() As String
            Get
                Return ResourceManager.GetString("Gbl006s", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Password Reset Email..
        '''</summary>
        Friend Shared ReadOnly Property Gbl007s() As String
            Get
                Return ResourceManager.GetString("Gbl007s", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Fail: Your secondary E-mail is incorrect.
        '''</summary>
        Friend Shared ReadOnly Property Gbl008f() As String
            Get
                Return ResourceManager.GetString("Gbl008f", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Success: Your answers have been verified..
        '''</summary>
        Friend Shared ReadOnly Property Gbl009s() As String
            Get
                Return ResourceManager.GetString("Gbl009s", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Fail: Answers did not match those on record.
        '''</summary>
        Friend Shared ReadOnly Property Gbl010f() As String
            Get
                Return ResourceManager.GetString("Gbl010f", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Success: Password Changed..
        '''</summary>
        Friend Shared ReadOnly Property Gbl011s() As String
            Get
                Return ResourceManager.GetString("Gbl011s", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Password Changed.
        '''</summary>
        Friend Shared ReadOnly Property Gbl012s() As String
            Get
                Return ResourceManager.GetString("Gbl012s", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Fail: Username not found: Check spelling or try your E-mail instead.
        '''</summary>
        Friend Shared ReadOnly Property Gbl013f() As String
            Get
                Return ResourceManager.GetString("Gbl013f", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Fail: E-mail not found.
        '''</summary>
        Friend Shared ReadOnly Property Gbl014f() As String
            Get
                Return ResourceManager.GetString("Gbl014f", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Passwords do not match.
        '''</summary>
        Friend Shared ReadOnly Property Gbl015f() As String
            Get
                Return ResourceManager.GetString("Gbl015f", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to New Passwords do not match.
        '''</summary>
        Friend Shared ReadOnly Property Gbl016f() As String
            Get
                Return ResourceManager.GetString("Gbl016f", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Email changed successfully.
        '''</summary>
        Friend Shared ReadOnly Property Gbl017f() As String
            Get
                Return ResourceManager.GetString("Gbl017f", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Fail: Email not sent.
        '''</summary>
        Friend Shared ReadOnly Property Gbl020f() As String
            Get
                Return ResourceManager.GetString("Gbl020f", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Your email was sent..
        '''</summary>
        Friend Shared ReadOnly Property Gbl021s() As String
            Get
                Return ResourceManager.GetString("Gbl021s", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Your email has been sent.
        '''</summary>
        Friend Shared ReadOnly Property Gbl022s() As String
            Get
                Return ResourceManager.GetString("Gbl022s", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to New Primary E-mail same as Secondary E-mail.
        '''</summary>
        Friend Shared ReadOnly Property Gbl023f() As String
            Get
                Return ResourceManager.GetString("Gbl023f", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to New Secondary E-mail same as Primary E-mail.
        '''</summary>
        Friend Shared ReadOnly Property Gbl024f() As String
            Get
                Return ResourceManager.GetString("Gbl024f", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Unknown error.
        '''</summary>
        Friend Shared ReadOnly Property Gbl025f() As String
            Get
                Return ResourceManager.GetString("Gbl025f", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Success: Manage Email..
        '''</summary>
        Friend Shared ReadOnly Property Gbl026s() As String
            Get
                Return ResourceManager.GetString("Gbl026s", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Thank you.
        '''</summary>
        Friend Shared ReadOnly Property Gbl027s() As String
            Get
                Return ResourceManager.GetString("Gbl027s", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Successfully sent email to your secondary address: {0}.
        '''</summary>
        Friend Shared ReadOnly Property Gbl028s() As String
            Get
                Return ResourceManager.GetString("Gbl028s", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Fail: Unlock Code is incorrect: Retry {0} more times.
        '''</summary>
        Friend Shared ReadOnly Property Gbl029f() As String
            Get
                Return ResourceManager.GetString("Gbl029f", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Success: Account Unlocked.
        '''</summary>
        Friend Shared ReadOnly Property Gbl030s() As String
            Get
                Return ResourceManager.GetString("Gbl030s", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Fail: You have reached your retry limit of {0}.
        '''</summary>
        Friend Shared ReadOnly Property Gbl031f() As String
            Get
                Return ResourceManager.GetString("Gbl031f", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Account Unlock Email.
        '''</summary>
        Friend Shared ReadOnly Property Gbl032s() As String
            Get
                Return ResourceManager.GetString("Gbl032s", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to Unlock code not sent to user: User E-Mail email address not found.
        '''</summary>
        Friend Shared ReadOnly Property Gbl033f() As String
            Get
                Return ResourceManager.GetString("Gbl033f", resourceCulture)
            End Get
        End Property
        
        '''<summary>
        '''Looks up a localized string similar to {1}\{0}.
        '''</summary>
        Friend Shared ReadOnly Property FieldsAre() As String
            Get
                Return ResourceManager.GetString("FieldsAre", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
