' Enumerates the synchronizer's status codes: start and finish, table or field checks and
' creation, structure analysis, data updates and inserts, record insertion and configuration data.
Namespace Sincronizador
''' <summary>
''' No values are assigned, so members number from zero in declaration order; inserting or
''' reordering shifts later values.
''' </summary>
Public Enum EstadoSincronizacion
    Iniciado
    Normal
    CampoNoExiste
    TablaNoExiste
    TablaCreada
    CamposCreados
    ErrorAlCrearCampos
    ErrorAlCrearTabla
    Finalizado

    AnalizandoEstructuraDeTabla
    EstructuraTablaCorrecta
    EstructuraTablaIncorrecta

    ActualizacionDatoCorrecta
    ErrorAlActualizarDato

    InsercionDeDatoCorrecta
    ErrorAlInsertarDato

    Registro_Insertando
    REgistro_InsertadoCorrecatamenta
    Registro_ErrorAlInsertarCampoEnRegistro
    DatoConfiguracionCorrecta
    DatoConfiguracionIncorrecta
    DatoConfiguracionDuplicado

    DatoConfiguracionCreadoCorrectamente
    DatoConfiguracionErrorAlCrearlo

End Enum
End Namespace
