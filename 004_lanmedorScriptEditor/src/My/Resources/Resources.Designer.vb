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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("lanmedor.ScriptEditor.Resources", GetType(Resources).Assembly)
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
        '''  Looks up a localized string similar to &lt;SyntaxDefinition name=&quot;MyAvalonEditExampleLanguage&quot;
        '''xmlns=&quot;http://ICSharpCode.net/sharpdevelop/syntaxdefinition/2008&quot;&gt;
        '''	&lt;Color name=&quot;Comment&quot; foreground=&quot;Gray&quot; /&gt;
        '''	&lt;Color name=&quot;String&quot; foreground=&quot;DarkMagenta&quot; /&gt;
        '''	&lt;Color name=&quot;Keywords&quot; fontWeight=&quot;bold&quot; /&gt;
        '''	&lt;RuleSet&gt;
        '''		&lt;Keywords color=&quot;Keywords&quot;&gt;
        '''			&lt;Word&gt;private&lt;/Word&gt;
        '''			&lt;Word&gt;public&lt;/Word&gt;
        '''			&lt;Word&gt;void&lt;/Word&gt;
        '''			&lt;Word&gt;this&lt;/Word&gt;
        '''			&lt;Word&gt;class&lt;/Word&gt;
        '''			&lt;Word&gt;if&lt;/Word&gt;
        '''			&lt;Word&gt;else&lt;/Word&gt;
        '''			&lt;Word&gt;import&lt;/Word&gt;
        '''			&lt;Word&gt;while&lt;/Word&gt;
        '''			&lt;Word&gt;for&lt;/Word&gt;
        '''		&lt;/Keywords&gt;
        '''		&lt;Span color=&quot;Comment&quot; begin=&quot;//&quot; /&gt;
        '''		&lt;Span color=&quot;Comment&quot; multiline=&quot;true&quot; begin=&quot;/\*&quot; end=&quot;\*/&quot; /&gt;
        '''		&lt;Span color=&quot;String&quot;  [Rest of string was truncated]&quot;;.
        '''</summary>
        Friend ReadOnly Property highlighting() As String
            Get
                Return ResourceManager.GetString("highlighting", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to for (var i = 1000; i &gt; 1; i = i / 2)
        '''{
        '''	if (i &gt; 500) {
        '''		var calc = i / 3;
        '''		if (calc &gt; 10) {
        '''			var test = 1000;
        '''		}
        '''		var test2 = 1000;
        '''		var test3 = 1000;
        '''	}
        '''}
        '''.
        '''</summary>
        Friend ReadOnly Property ls_Script() As String
            Get
                Return ResourceManager.GetString("ls_Script", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to &lt;LoopPattern&gt; High.LeftPoint&lt;/LoopPattern&gt;
        '''Set Void v1 = GetValue
        '''LoopStart
        '''	Set v1 = GetValue
        '''	if v1 = &quot;Test&quot;
        '''		Break
        '''	LoopStart
        '''		If v1 = &quot;Test2&quot;
        '''			Break
        '''	LoopEnd
        '''LoopEnd
        '''a = 10
        '''b = 20.
        '''</summary>
        Friend ReadOnly Property ls_Test() As String
            Get
                Return ResourceManager.GetString("ls_Test", resourceCulture)
            End Get
        End Property

        '''<summary>
        '''  Looks up a localized string similar to &lt;LoopPattern&gt; High.LeftPoint&lt;/LoopPattern&gt;
        '''a = 10
        '''b = 20.
        '''</summary>
        Friend ReadOnly Property ls_Test2() As String
            Get
                Return ResourceManager.GetString("ls_Test2", resourceCulture)
            End Get
        End Property
    End Module
End Namespace
