Public Module JK_Module_Optima
    ''' <summary>The ERP login of this process, kept by the caller.</summary>
    Public JK_OPT_Login As Object
End Module
