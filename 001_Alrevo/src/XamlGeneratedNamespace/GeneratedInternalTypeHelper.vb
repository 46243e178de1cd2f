' Lets the WPF XAML loader create objects, read and write properties, build delegates and attach
' events through reflection. It overrides InternalTypeHelper and widens binding flags to include
' non-public members where needed.
Namespace Alrevo.XamlGeneratedNamespace
    
    <System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0"),  _
     System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Never)>  _
    Public NotInheritable Class GeneratedInternalTypeHelper
        Inherits System.Windows.Markup.InternalTypeHelper
        
        ''' <summary>
        ''' NonPublic is included in the binding flags, so types with Friend or Private constructors
        ''' can still be instantiated; the culture is forwarded to the constructor binding.
        ''' </summary>
        Protected Overrides Function CreateInstance(ByVal type As System.Type, ByVal culture As System.Globalization.CultureInfo) As Object
            Return System.Activator.CreateInstance(type, System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.Public Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.CreateInstance, Nothing, Nothing, culture)
        End Function
        
        ''' <summary>
        ''' No binder or index is passed, so only non-indexed properties are read; the caller's
        ''' culture is forwarded.
        ''' </summary>
        Protected Overrides Function GetPropertyValue(ByVal propertyInfo As System.Reflection.PropertyInfo, ByVal target As Object, ByVal culture As System.Globalization.CultureInfo) As Object
            Return propertyInfo.GetValue(target, System.Reflection.BindingFlags.Default, Nothing, Nothing, culture)
        End Function
        
        Protected Overrides Sub SetPropertyValue(ByVal propertyInfo As System.Reflection.PropertyInfo, ByVal target As Object, ByVal value As Object, ByVal culture As System.Globalization.CultureInfo)
            propertyInfo.SetValue(target, value, System.Reflection.BindingFlags.Default, Nothing, Nothing, culture)
        End Sub
        
        ''' <summary>
        ''' Calls a non-public instance method named _CreateDelegate on the target itself, with the
        ''' delegate type and handler name; if the target lacks it, InvokeMember throws
        ''' MissingMethodException.
        ''' </summary>
        Protected Overrides Function CreateDelegate(ByVal delegateType As System.Type, ByVal target As Object, ByVal handler As String) As System.Delegate
            Return CType(target.GetType.InvokeMember("_CreateDelegate", System.Reflection.BindingFlags.Instance Or System.Reflection.BindingFlags.NonPublic Or System.Reflection.BindingFlags.InvokeMethod, Nothing, target, New Object() {delegateType, handler}, Nothing), System.Delegate)
        End Function
        
        Protected Overrides Sub AddEventHandler(ByVal eventInfo As System.Reflection.EventInfo, ByVal target As Object, ByVal handler As System.Delegate)
            eventInfo.AddEventHandler(target, handler)
        End Sub
    End Class
End Namespace
