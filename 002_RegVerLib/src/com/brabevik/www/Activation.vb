Namespace com.brabevik.www
'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")> _
Public Delegate Sub CalculateOrderCostCompletedEventHandler(ByVal sender As Object, ByVal e As CalculateOrderCostCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")> _
Public Delegate Sub ActivateCompletedEventHandler(ByVal sender As Object, ByVal e As ActivateCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")> _
Public Delegate Sub DeActivateCompletedEventHandler(ByVal sender As Object, ByVal e As DeActivateCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")> _
Public Delegate Sub RegisterCompletedEventHandler(ByVal sender As Object, ByVal e As RegisterCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")> _
Public Delegate Sub CheckVersionCompletedEventHandler(ByVal sender As Object, ByVal e As CheckVersionCompletedEventArgs)

'''<remarks/>
<System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.1433")> _
Public Delegate Sub UninstallQuestinaireCompletedEventHandler(ByVal sender As Object, ByVal e As UninstallQuestinaireCompletedEventArgs)
End Namespace
