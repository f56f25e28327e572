Imports System.CodeDom.Compiler

Namespace WsDataPumpNS
    ''' <summary>
    ''' Tagged as tool-generated so code analysis can tell these delegates from hand-written code;
    ''' hand edits here can be lost if the service proxies are regenerated.
    ''' </summary>
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub ExecuteStoredProcCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteStoredProcCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub ExecuteStoredProcReturningDataSetCompletedEventHandler(ByVal sender As Object, ByVal e As ExecuteStoredProcReturningDataSetCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetDataSetCompletedEventHandler(ByVal sender As Object, ByVal e As GetDataSetCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetDefaultValuesCompletedEventHandler(ByVal sender As Object, ByVal e As GetDefaultValuesCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetFiltersCompletedEventHandler(ByVal sender As Object, ByVal e As GetFiltersCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub UpdateCompletedEventHandler(ByVal sender As Object, ByVal e As UpdateCompletedEventArgs)
End Namespace

Namespace WsLockNS
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub LockCompletedEventHandler(ByVal sender As Object, ByVal e As LockCompletedEventArgs)
End Namespace

Namespace WsMetaInfoNS
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetObjectInfoCompletedEventHandler(ByVal sender As Object, ByVal e As GetObjectInfoCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetObjectNamesCompletedEventHandler(ByVal sender As Object, ByVal e As GetObjectNamesCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetSchemaCompletedEventHandler(ByVal sender As Object, ByVal e As GetSchemaCompletedEventArgs)
End Namespace

Namespace WsSecurityNS
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetCompaniesCompletedEventHandler(ByVal sender As Object, ByVal e As GetCompaniesCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetDepartmentsCompletedEventHandler(ByVal sender As Object, ByVal e As GetDepartmentsCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetDivisionsCompletedEventHandler(ByVal sender As Object, ByVal e As GetDivisionsCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetPermissionsCompletedEventHandler(ByVal sender As Object, ByVal e As GetPermissionsCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub IsAccessGrantedCompletedEventHandler(ByVal sender As Object, ByVal e As IsAccessGrantedCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub LogInCompletedEventHandler(ByVal sender As Object, ByVal e As LogInCompletedEventArgs)

    ''' <summary>
    ''' Only this handler takes the base AsyncCompletedEventArgs, because log out returns no result;
    ''' a handler can inspect only Error, Cancelled and UserState.
    ''' </summary>
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub LogOutCompletedEventHandler(ByVal sender As Object, ByVal e As System.ComponentModel.AsyncCompletedEventArgs)
End Namespace

Namespace WsTranslationNS
    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub GetLanguageListCompletedEventHandler(ByVal sender As Object, ByVal e As GetLanguageListCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub TranslateCompletedEventHandler(ByVal sender As Object, ByVal e As TranslateCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub TranslateDataSetCompletedEventHandler(ByVal sender As Object, ByVal e As TranslateDataSetCompletedEventArgs)

    <GeneratedCode("System.Web.Services", "2.0.50727.42")>
    Public Delegate Sub TranslateLabelCompletedEventHandler(ByVal sender As Object, ByVal e As TranslateLabelCompletedEventArgs)
End Namespace
