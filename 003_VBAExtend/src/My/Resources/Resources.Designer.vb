Option Strict On
Option Explicit On


Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0"), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
     Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module Resources

        Private resourceMan As Global.System.Resources.ResourceManager

        Private resourceCulture As Global.System.Globalization.CultureInfo

        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
        Friend ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("VBAExtend.Resources", GetType(Resources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property

        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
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

        '''<summary>
        '''  Looks up a localized string similar to &lt;customUI xmlns=&quot;http://schemas.microsoft.com/office/2006/01/customui&quot;&gt;
        '''&lt;ribbon&gt;
        '''  &lt;tabs&gt;
        '''    &lt;tab id=&quot;tabAddIns&quot; label=&quot;Add-ins&quot;&gt;
        '''      &lt;group id=&quot;SetupCopyBackup&quot; label=&quot;Backup/Restore&quot;&gt;
        '''        &lt;button id=&quot;btnBackupThisWorkbook&quot; imageMso=&quot;TripHseMastering&quot; size=&quot;normal&quot; label=&quot;Backup This Workbook&quot; onAction=&quot;CallBackBackupThisWorkbook&quot; getEnabled=&quot;Callback_GetEnabled&quot; getVisible=&quot;Callback_GetVisibility&quot; /&gt;
        '''        &lt;comboBox id=&quot;cmbRestoreBackupThisWorkbook&quot; label=&quot;Restore Backup this Workbook&quot; sizeString=&quot;1234567890&quot; m [rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property CustomUI() As String
            Get
                Return ResourceManager.GetString("CustomUI", resourceCulture)
            End Get
        End Property

    End Module
End Namespace
