-- The m6 tables that the module Dralefen.Datos.Datos (src/Datos/Datos.vb) reads and writes in the
-- local mode, plus the login tables that the SQL of m6Global.UsuariosBDD/UsuariosSVR reads.
-- One table per data class, its columns named as the class's properties (Datos.Leer maps them by
-- name); the key columns that are no property say whose rows they are: Form, Idioma, Perfil,
-- Modelo, Empresa (an empty Perfil, Modelo or Empresa holds for all), Orden (the order read).
-- Run with sqlcmd, naming the session database (m6Global.m6BDD) and its engine database (the end):
--   sqlcmd -S <server> -f 65001 -i m6Schema.sql -v BDD=<session_db> Motor=<engine_db>
USE [$(BDD)];

-- Scalar settings: ADFSServer, Version, VersionStd, FormLogks, FormMessages, FormSAT.
CREATE TABLE m6Config (
    Nombre nvarchar(50) NOT NULL PRIMARY KEY,
    Valor nvarchar(max) NULL
);

CREATE TABLE m6Idioma (
    ID int NOT NULL PRIMARY KEY,
    Descripcion nvarchar(100) NOT NULL,
    ISO nvarchar(10) NULL
);

CREATE TABLE m6Colores (
    Aplicacion nvarchar(100) NOT NULL,
    Color nvarchar(10) NOT NULL,
    R tinyint NOT NULL,
    G tinyint NOT NULL,
    B tinyint NOT NULL,
    PRIMARY KEY (Aplicacion, Color)
);

CREATE TABLE m6Logos (
    Aplicacion nvarchar(100) NOT NULL PRIMARY KEY,
    Logo1 varbinary(max) NULL,
    Logo2 varbinary(max) NULL
);

CREATE TABLE m6Mensaje (
    Name nvarchar(100) NOT NULL DEFAULT '',
    Mensaje nvarchar(100) NOT NULL,
    Idioma int NOT NULL,
    Texto nvarchar(max) NULL,
    PRIMARY KEY (Name, Mensaje, Idioma)
);

CREATE TABLE m6PerfilDatos (
    Perfil nvarchar(50) NOT NULL PRIMARY KEY,
    Descripcion nvarchar(200) NULL,
    Server nvarchar(200) NULL,
    BDD nvarchar(128) NULL,
    Externo nvarchar(200) NULL,
    Imagen varbinary(max) NULL,
    AccesoLog bit NOT NULL DEFAULT 0,
    AccesoSat bit NOT NULL DEFAULT 0,
    m6 bit NOT NULL DEFAULT 0,
    FormPrincipal int NOT NULL DEFAULT 0,
    TituloPrincipal int NOT NULL DEFAULT 0
);

-- A user's saved environments (filters) per form and profile: PerfilDatos.Entornos and, for one
-- form, DatosForm.OpcionesUsuario (Nombre, Filtro).
CREATE TABLE m6Entorno (
    Form int NOT NULL,
    Perfil nvarchar(50) NOT NULL,
    Usuario nvarchar(100) NOT NULL,
    Nombre nvarchar(200) NOT NULL,
    Filtro nvarchar(max) NULL,
    PRIMARY KEY (Form, Perfil, Usuario, Nombre)
);

CREATE TABLE m6Form (
    Form int NOT NULL,
    Idioma int NOT NULL,
    AutoPanels bit NOT NULL DEFAULT 0,
    FormsLNK nvarchar(max) NULL,
    OpcionDefecto bit NOT NULL DEFAULT 0,
    Tipo nchar(1) NOT NULL,
    Titulo nvarchar(200) NULL,
    TituloPerfil int NOT NULL DEFAULT 0,
    PRIMARY KEY (Form, Idioma)
);

CREATE TABLE m6Accion (
    Form int NOT NULL,
    Idioma int NOT NULL,
    Perfil nvarchar(50) NOT NULL DEFAULT '',
    Modelo nvarchar(50) NOT NULL DEFAULT '',
    Orden int NOT NULL DEFAULT 0,
    Accion nvarchar(50) NOT NULL,
    Descripcion nvarchar(200) NULL,
    EnableIns bit NOT NULL DEFAULT 0,
    EnableSel bit NOT NULL DEFAULT 0,
    EnableUpd bit NOT NULL DEFAULT 0,
    Final int NOT NULL DEFAULT 0,
    FormLink int NOT NULL DEFAULT 0,
    Imagen varbinary(max) NULL,
    ObjetoDB nvarchar(200) NULL,
    ObjetoDBFinal nvarchar(200) NULL,
    ToolTip nvarchar(200) NULL,
    m6LoginAcción int NOT NULL DEFAULT 0,
    m6LoginActivo nvarchar(100) NULL,
    m6LoginMail nvarchar(100) NULL,
    m6LoginPassword nvarchar(100) NULL,
    m6LoginUserID nvarchar(100) NULL
);

CREATE TABLE m6Control (
    Form int NOT NULL,
    Idioma int NOT NULL,
    Perfil nvarchar(50) NOT NULL DEFAULT '',
    Modelo nvarchar(50) NOT NULL DEFAULT '',
    ID int NOT NULL,
    Orden int NOT NULL DEFAULT 0,
    Tipo nvarchar(50) NOT NULL,
    Label nvarchar(200) NULL,
    LinkDB nvarchar(200) NULL,
    Defecto nvarchar(max) NULL,
    Parametros nvarchar(max) NULL,
    ToolTip nvarchar(200) NULL,
    CSSColumns nvarchar(max) NULL,
    CSSControl nvarchar(max) NULL,
    Columna int NOT NULL DEFAULT 0,
    FormD int NOT NULL DEFAULT 0,
    Tamano int NOT NULL DEFAULT 0,
    Codigo bit NOT NULL DEFAULT 0,
    Enabled bit NOT NULL DEFAULT 1,
    LogChange bit NOT NULL DEFAULT 0,
    NewLine bit NOT NULL DEFAULT 0,
    Obligatorio bit NOT NULL DEFAULT 0,
    SoloAlta bit NOT NULL DEFAULT 0,
    VarSet bit NOT NULL DEFAULT 0,
    Visible bit NOT NULL DEFAULT 1,
    Imagen varbinary(max) NULL,
    Imagen2 varbinary(max) NULL
);

-- Control.AccionesControl: the actions a control runs on its events.
CREATE TABLE m6ControlAccion (
    Form int NOT NULL,
    Control int NOT NULL,
    Orden int NOT NULL DEFAULT 0,
    Evento nvarchar(50) NULL,
    Accion nvarchar(50) NULL,
    ObjetoDB nvarchar(200) NULL
);

-- The options of menu form FormPadre; Form is the form an option opens.
CREATE TABLE m6Opcion (
    FormPadre int NOT NULL,
    Idioma int NOT NULL,
    Perfil nvarchar(50) NOT NULL DEFAULT '',
    Modelo nvarchar(50) NOT NULL DEFAULT '',
    Empresa nvarchar(50) NOT NULL DEFAULT '',
    Orden int NOT NULL DEFAULT 0,
    ID int NOT NULL,
    Defecto bit NOT NULL DEFAULT 0,
    Descripcion nvarchar(200) NULL,
    Form int NOT NULL DEFAULT 0,
    TipoForm nchar(1) NOT NULL,
    ProcesoWF int NOT NULL DEFAULT 0,
    VarVisible nvarchar(200) NULL,
    Imagen varbinary(max) NULL,
    Imagen2 varbinary(max) NULL
);

CREATE TABLE m6Panel (
    Form int NOT NULL,
    Panel int NOT NULL,
    Col int NOT NULL DEFAULT 0,
    Columns int NOT NULL DEFAULT 0,
    [Row] int NOT NULL DEFAULT 0,
    [Rows] int NOT NULL DEFAULT 0,
    Rows0 int NOT NULL DEFAULT 0,
    Estado int NOT NULL DEFAULT 0,
    IsHeigh0 bit NOT NULL DEFAULT 0,
    Visible bit NOT NULL DEFAULT 1,
    PRIMARY KEY (Form, Panel)
);

CREATE TABLE m6Dashboard (
    Form int NOT NULL,
    Panel int NOT NULL,
    Label nvarchar(200) NULL,
    Fila int NOT NULL DEFAULT 0,
    Filas int NOT NULL DEFAULT 0,
    Columna int NOT NULL DEFAULT 0,
    Columnas int NOT NULL DEFAULT 0
);

-- The sub-forms (Form) of multi-form FormPadre.
CREATE TABLE m6MultiForm (
    FormPadre int NOT NULL,
    Form int NOT NULL,
    Label nvarchar(200) NULL,
    TipoForm nchar(1) NOT NULL,
    Fila int NOT NULL DEFAULT 0,
    Filas int NOT NULL DEFAULT 0,
    Columna int NOT NULL DEFAULT 0,
    Columnas int NOT NULL DEFAULT 0,
    HSplit bit NOT NULL DEFAULT 0,
    VSplit bit NOT NULL DEFAULT 0
);

CREATE TABLE m6WorkFlow (
    Form int NOT NULL,
    Proceso int NOT NULL,
    ObjetoDB nvarchar(200) NULL,
    Estado int NOT NULL DEFAULT 0,
    EstadoC int NOT NULL DEFAULT 0,
    EstadoR int NOT NULL DEFAULT 0,
    Direccion int NOT NULL DEFAULT 0,
    DireccionD int NOT NULL DEFAULT 0,
    DireccionE int NOT NULL DEFAULT 0,
    DProceso nvarchar(200) NULL,
    DEstado nvarchar(200) NULL,
    DEstadoC nvarchar(200) NULL,
    DEstadoR nvarchar(200) NULL,
    DDireccion nvarchar(200) NULL,
    DDireccionD nvarchar(200) NULL,
    DDireccionE nvarchar(200) NULL
);

-- Profile keys: ValorK says whether the key's restrictions apply for a value; per form they
-- remove actions (Clave.ObjetosDB) and options (Clave.Opciones) and set controls (Clave.Controls).
CREATE TABLE m6Clave (
    Clave nvarchar(50) NOT NULL,
    Valor nvarchar(200) NOT NULL DEFAULT '',
    ValorK bit NOT NULL DEFAULT 0,
    PRIMARY KEY (Clave, Valor)
);

CREATE TABLE m6ClaveObjetoDB (
    Clave nvarchar(50) NOT NULL,
    Form int NOT NULL,
    ObjetoDB nvarchar(200) NOT NULL,
    PRIMARY KEY (Clave, Form, ObjetoDB)
);

CREATE TABLE m6ClaveOpcion (
    Clave nvarchar(50) NOT NULL,
    Form int NOT NULL,
    Opcion int NOT NULL,
    PRIMARY KEY (Clave, Form, Opcion)
);

-- Codes: 0 leaves the control's property as loaded, 1 sets it, any other value clears it.
CREATE TABLE m6ControlK (
    Clave nvarchar(50) NOT NULL,
    Form int NOT NULL,
    ID int NOT NULL,
    Visible int NOT NULL DEFAULT 0,
    Enabled int NOT NULL DEFAULT 0,
    Obligatorio int NOT NULL DEFAULT 0,
    LogChange int NOT NULL DEFAULT 0,
    Click int NOT NULL DEFAULT 0,
    PRIMARY KEY (Clave, Form, ID)
);

-- Last (Fecha) and top (Veces) codes a user opened in a form.
CREATE TABLE m6LastTop (
    Perfil nvarchar(50) NOT NULL,
    Usuario nvarchar(100) NOT NULL,
    Form int NOT NULL,
    Codigo nvarchar(200) NOT NULL,
    Veces int NOT NULL DEFAULT 0,
    Fecha datetime NOT NULL,
    PRIMARY KEY (Perfil, Usuario, Form, Codigo)
);

CREATE TABLE m6Lock (
    Clave nvarchar(100) NOT NULL,
    Codigo nvarchar(300) NOT NULL,
    Usuario nvarchar(100) NOT NULL,
    Fecha datetime NOT NULL,
    PRIMARY KEY (Clave, Codigo)
);

CREATE TABLE m6LogM6 (
    Fecha datetime NOT NULL,
    Usuario nvarchar(100) NULL,
    Form int NOT NULL,
    LinkDB nvarchar(200) NULL,
    ValorA nvarchar(max) NULL,
    ValorP nvarchar(max) NULL,
    VarSets nvarchar(max) NULL,
    NavList nvarchar(max) NULL,
    Codigo nvarchar(400) NULL,
    Accion nvarchar(50) NULL
);

CREATE TABLE m6LogPrintExport (
    Fecha datetime NOT NULL,
    Usuario nvarchar(100) NULL,
    Mail nvarchar(256) NULL,
    Form int NOT NULL,
    ObjetoDB nvarchar(200) NULL,
    Regs int NOT NULL DEFAULT 0,
    Vars nvarchar(max) NULL,
    Filter nvarchar(max) NULL,
    Nav nvarchar(max) NULL
);

CREATE TABLE m6MensajeM6 (
    Usuario nvarchar(100) NOT NULL,
    Remitente nvarchar(100) NULL,
    Texto nvarchar(max) NULL,
    Fecha datetime NOT NULL,
    Leido bit NOT NULL DEFAULT 0
);

-- A task becomes a message of m6MensajeM6 once Inicio less Alarma minutes has come.
CREATE TABLE m6TareaM6 (
    Usuario nvarchar(100) NOT NULL,
    Texto nvarchar(max) NULL,
    Inicio datetime2 NULL,
    Alarma int NOT NULL DEFAULT 0,
    Fecha datetime NOT NULL
);

-- The engine database, m6Global.m6BDDMotor (the session database's name with "_m6", or without
-- "_Standard"), where m6ConexiónDB runs while its M6 flag is set and WndObligatorioNoVisible and
-- WndUsers work: m6LogInParams, m6LoginUsers, m6LoginTokens and, as synonyms, the session
-- database's m6Control and m6Clave, so that the hidden and required flags set there are the ones
-- LeerForm2 reads.
USE [$(Motor)];
CREATE SYNONYM m6Control FOR [$(BDD)].dbo.m6Control;
CREATE SYNONYM m6Clave FOR [$(BDD)].dbo.m6Clave;

-- cFrmReport signs PDFs with the certificate of this serial number (first row).
CREATE TABLE m6LogInParams (
    CertificadoPDF nvarchar(100) NULL
);

-- Read by the SQL of m6Global.UsuariosBDD and UsuariosSVR.
CREATE TABLE m6LoginUsers (
    ID nvarchar(100) NOT NULL PRIMARY KEY,
    eMail nvarchar(256) NULL
);

CREATE TABLE m6LoginTokens (
    UserID nvarchar(100) NOT NULL,
    BDD nvarchar(128) NULL,
    Expirado bit NOT NULL DEFAULT 0,
    IP nvarchar(50) NULL
);
