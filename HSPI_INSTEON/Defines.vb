Module Defines
    '===================== Change these parts for each plugin ================================
    '   Must match the filename of the INI file
    Public Const IFACE_NAME As String = "Insteon"

    '   Must match the filename of the INI file
    Public Const INI_NAME As String = IFACE_NAME & ".ini"

    Public Const BUILD_TYPE As String = "Release"

    Public Const PLUGIN_REQUIRES_LICENSE As Integer = 1

    ''' <summary>
    ''' A writable field rather than a constant; it evaluates to "HSPI_Insteon".
    ''' </summary>
    Public HSPINAME As String = "HSPI_" & IFACE_NAME

    ''' <summary>
    ''' Computed once from HSPINAME, giving "HSPI_Insteon.DLL"; reassigning HSPINAME later does not
    ''' change it.
    ''' </summary>
    Public PLUGINFILENAME As String = HSPINAME & ".DLL"

    Public VERSIONTEXT As String = "HYBRID PLM VERSION "

    '==================== End Change these parts for each plugin =============================

    Public Const COPYRIGHT As String = "(c) 2008 GalvoVex, LLC. and HomeSeer Technologies, LLC."

    ' ======================= EXPIRING COPY OF PLUGIN

    Public Const EXPIRES As Boolean = False

    Public Const EXPIRES_DATE As Date = #12/1/2005#

    ' ===============================================
End Module
