-- LORVAVEX.MINETRA.CoreFoundation: the base tables of the books layer, in their plainest working form.
-- A book is a row of dbCONF_BLOQ (DES_BLOQ name, CVE_DOC template, FOL_ACT next folio, ESTATUS 'A')
-- and of dbMAESTRA (TAB_ENC header table, TAB_DET detail table); its tables are created at run time
-- from its template's fields (dbPLANTILLA, dbDOC_GRL01). The users table is PROCNASA's (USUARIOS).
CREATE TABLE dbCONF_BLOQ (
    CVE_BLOQ INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    DES_BLOQ NVARCHAR(100) NOT NULL,
    DESCRIPCION NVARCHAR(255) NULL,
    CVE_DOC INT NULL,
    ESTATUS NVARCHAR(1) NOT NULL DEFAULT 'A',
    FOL_INIT INT NOT NULL DEFAULT 1,
    FOL_ACT INT NOT NULL DEFAULT 1,
    INTERNO BIT NULL,
    ES_MODULO BIT NULL,
    MODULO NVARCHAR(100) NULL,
    ULT_USUARIO NVARCHAR(50) NULL
);
CREATE TABLE dbMAESTRA (
    CVE_BLOQ INT NOT NULL PRIMARY KEY,
    TAB_ENC NVARCHAR(128) NOT NULL,
    TAB_DET NVARCHAR(128) NULL
);
-- templates
CREATE TABLE dbPLANTILLA (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    Description NVARCHAR(255) NULL,
    Version NVARCHAR(50) NULL,
    BookId INT NULL,
    ParentTemplate INT NULL
);
-- menus: folders and options
CREATE TABLE dbNIVMEN00 (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDPADRE00 INT NOT NULL DEFAULT 0,
    OPCION00 NVARCHAR(100) NOT NULL,
    DESCRIPCION NVARCHAR(255) NULL,
    PROGRAMCODE00 NVARCHAR(50) NULL,
    CLAVE NVARCHAR(20) NULL
);
CREATE TABLE dbDBFILE01 (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    IDPADRE01 INT NOT NULL DEFAULT 0,
    DESCCT01 NVARCHAR(100) NOT NULL,
    DESCRIPCION NVARCHAR(255) NULL,
    TIPO01 INT NOT NULL DEFAULT 0,
    TIPOOPCION NVARCHAR(30) NULL,
    EXE01 NVARCHAR(255) NULL,
    DESCLG01 INT NOT NULL DEFAULT 0,
    PARAM01 NVARCHAR(255) NULL,
    ICONO01 VARBINARY(MAX) NULL,
    PROGRAMCODE NVARCHAR(50) NULL,
    CLAVE NVARCHAR(20) NULL
);
CREATE TABLE dbPermisos (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    ProgramCode NVARCHAR(50) NULL,
    OptionId INT NOT NULL,
    Descripcion NVARCHAR(100) NULL
);
-- projects and who may open them; session variables
CREATE TABLE dbPROJECTS (
    PROJECTID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    PROJECTNAME NVARCHAR(100) NULL,
    PROJECTKEY NVARCHAR(50) NOT NULL
);
CREATE TABLE dbPROJECTPERMIT (
    PROJECTKEY NVARCHAR(50) NOT NULL,
    INICIALES NVARCHAR(10) NOT NULL,
    PERMIT BIT NOT NULL DEFAULT 0
);
CREATE TABLE dbREL_GROUP_USER (
    GROUP_NAME NVARCHAR(50) NOT NULL,
    INICPW NVARCHAR(10) NOT NULL
);
CREATE TABLE dbPROJECT_PERMIT_GROUPS (
    PROJECT_CODE NVARCHAR(50) NOT NULL,
    GROUP_CODE NVARCHAR(50) NOT NULL,
    PERMIT BIT NOT NULL DEFAULT 0
);
CREATE TABLE dbSessVars_DET (
    SESSION_ID INT NOT NULL,
    VAR_NAME NVARCHAR(100) NOT NULL,
    VAR_VALUE NVARCHAR(255) NULL
);
-- files taken in by the invoice import
CREATE TABLE dbFilesProcessed (
    ID INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    fileName NVARCHAR(255) NULL,
    fileNameEnc NVARCHAR(255) NULL,
    fileNameDet NVARCHAR(255) NULL,
    fileNameCCE NVARCHAR(255) NULL,
    isProcessed BIT NOT NULL DEFAULT 0,
    ID_Operation INT NULL,
    ID_Comprobante INT NULL,
    Error BIT NOT NULL DEFAULT 0,
    fecha DATETIME NULL
);
-- template fields
CREATE TABLE dbDOC_GRL01 (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TemplateId] INT NULL,
    [FieldName] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [Documentation] NVARCHAR(MAX) NULL,
    [FieldType] NVARCHAR(255) NULL,
    [Length] INT NULL,
    [SectionType] NVARCHAR(255) NULL,
    [Coord_X] INT NULL,
    [Coord_Y] INT NULL,
    [Width] INT NULL,
    [TabIndex] INT NULL,
    [Hide] BIT NULL,
    [isMandatory] BIT NULL,
    [Read_Only] BIT NULL,
    [Letter] NVARCHAR(255) NULL,
    [HelpId] INT NULL,
    [DefaultValue] NVARCHAR(MAX) NULL,
    [BaseField] INT NULL,
    [BindingField] NVARCHAR(255) NULL,
    [BindingTable] INT NULL,
    [HourType] BIT NULL,
    [Unique] BIT NULL,
    [isKeyField] BIT NULL,
    [ActualizaChecka] BIT NULL
);
-- helps: a table and the columns they show
CREATE TABLE dbTAB_EST (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [Field1] NVARCHAR(255) NULL,
    [Field2] NVARCHAR(255) NULL,
    [Field3] NVARCHAR(255) NULL,
    [Field4] NVARCHAR(255) NULL,
    [Field5] NVARCHAR(255) NULL,
    [FilterId] INT NULL,
    [Header1] NVARCHAR(255) NULL,
    [Header2] NVARCHAR(255) NULL,
    [Header3] NVARCHAR(255) NULL,
    [Header4] NVARCHAR(255) NULL,
    [Header5] NVARCHAR(255) NULL,
    [Status] INT NULL,
    [TableName] NVARCHAR(255) NULL
);
-- reports
CREATE TABLE dbREPORTS (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ActualizarPorChk] BIT NULL,
    [Description] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL,
    [ReportType] INT NULL,
    [SQLStatement] NVARCHAR(MAX) NULL,
    [StoredProcedure] NVARCHAR(MAX) NULL
);
-- report questions (parameters)
CREATE TABLE dbREPORT_QUESTIONS (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [CompareOperator] NVARCHAR(255) NULL,
    [DefaultValue] NVARCHAR(MAX) NULL,
    [EnvironmentVariable] INT NULL,
    [FieldType] NVARCHAR(255) NULL,
    [FilterName] NVARCHAR(255) NULL,
    [FilterPrompt] NVARCHAR(255) NULL,
    [HelpId] INT NULL,
    [Obligatorio] BIT NULL,
    [SoloLectura] BIT NULL,
    [ReportId] INT NULL,
    [Orden] INT NULL
);
-- journal captures
CREATE TABLE dbPolicyConfig (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BookId] INT NULL,
    [Code] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL
);
-- accounting systems
CREATE TABLE dbAccountingSystem (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BookRelacionCuentaDepto] NVARCHAR(255) NULL,
    [Clave] NVARCHAR(255) NULL,
    [Descripcion] NVARCHAR(255) NULL,
    [IdAuxAnual] INT NULL,
    [IdAuxMensual] INT NULL,
    [IdBalanzaComprobacion] INT NULL,
    [IdBookPolizas] INT NULL,
    [IdBookPresupuestos] INT NULL,
    [IdBookSaldos] INT NULL,
    [IdCapturaContable] INT NULL,
    [IdCatalogoCuentas] INT NULL,
    [IdCatalogoDeptos] INT NULL,
    [IdPolizasPorFecha] INT NULL,
    [IdPolizasXFechaResumen] INT NULL,
    [Nombre] NVARCHAR(255) NULL,
    [EsEmpresaConsolidadora] NVARCHAR(1) NULL
);
-- ...read by 002 frmConsolidaPresupuesto as table eAccountingSystem (num_Doc, Clave, Nombre, EsEmpresaConsolidadora 'S')
GO
CREATE VIEW eAccountingSystem AS SELECT Id AS NUM_DOC, * FROM dbAccountingSystem;
GO
-- tree views of books
CREATE TABLE dbBookTreeStructCfg (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [BookId] INT NULL,
    [KeyField] NVARCHAR(255) NULL,
    [ParentField] NVARCHAR(255) NULL,
    [TextField] NVARCHAR(255) NULL
);
-- program buttons
CREATE TABLE dbButton (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Description] NVARCHAR(255) NULL,
    [Enabled] BIT NULL,
    [ExeFullPath] NVARCHAR(255) NULL,
    [ExeParameters] NVARCHAR(MAX) NULL,
    [IconPath] NVARCHAR(255) NULL,
    [IdConfiguracion] INT NULL,
    [MinetraOptionType] NVARCHAR(255) NULL,
    [MinetraParameters] NVARCHAR(MAX) NULL,
    [OptionTypeId] INT NULL,
    [Order] INT NULL,
    [ProcessType] NVARCHAR(255) NULL,
    [ProgramName] NVARCHAR(255) NULL,
    [ProgramSectionName] NVARCHAR(255) NULL,
    [Prompt] NVARCHAR(255) NULL,
    [LastUser] NVARCHAR(255) NULL,
    IconImage VARBINARY(MAX) NULL
);
-- outside databases
CREATE TABLE dbDatabaseConnection (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Database] NVARCHAR(255) NULL,
    [DatabaseType] INT NULL,
    [Password] NVARCHAR(255) NULL,
    [ProgramName] NVARCHAR(255) NULL,
    [ProgramSectionName] NVARCHAR(255) NULL,
    [Server] NVARCHAR(255) NULL,
    [UserName] NVARCHAR(255) NULL
);
-- e-mail templates
CREATE TABLE dbEmailTemplate (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Body] NVARCHAR(MAX) NULL,
    [DisplayName] BIT NULL,
    [EmailSender] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL,
    [Subject] NVARCHAR(255) NULL
);
-- integrators
CREATE TABLE dbIntegradorConfig (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [BookId] INT NULL
);
-- folio series
CREATE TABLE dbMatricula (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Descripcion] NVARCHAR(255) NULL,
    [NextFol] INT NULL,
    [Serie] NVARCHAR(255) NULL
);
-- stored statements
CREATE TABLE dbProceduresDb (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL,
    [StoredProcedure] NVARCHAR(MAX) NULL
);
-- ...registered as the internal book ProceduresDb, whose table installers look up by book name
INSERT INTO dbCONF_BLOQ (DES_BLOQ, DESCRIPCION, ESTATUS, INTERNO) VALUES ('ProceduresDb', 'Procedimientos del sistema', 'A', 1);
INSERT INTO dbMAESTRA (CVE_BLOQ, TAB_ENC) SELECT CVE_BLOQ, 'dbProceduresDb' FROM dbCONF_BLOQ WHERE DES_BLOQ = 'ProceduresDb';
-- program variables
CREATE TABLE dbProjectVariable (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [NumeroValue] DECIMAL(18,6) NULL,
    [ProgramName] NVARCHAR(255) NULL,
    [SectionName] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL
);
-- ...read as the internal book iProjectVariables (NUM_DOC, VariableName), as 002's process-month lookups do
GO
CREATE VIEW viProjectVariables AS SELECT Id AS NUM_DOC, ProgramName, SectionName, Name AS VariableName, NumeroValue FROM dbProjectVariable;
GO
INSERT INTO dbCONF_BLOQ (DES_BLOQ, DESCRIPCION, ESTATUS, INTERNO) VALUES ('iProjectVariables', 'Variables del proyecto', 'A', 1);
INSERT INTO dbMAESTRA (CVE_BLOQ, TAB_ENC) SELECT CVE_BLOQ, 'viProjectVariables' FROM dbCONF_BLOQ WHERE DES_BLOQ = 'iProjectVariables';
-- agendas
CREATE TABLE dbScheduleConfig (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [BookId] INT NULL,
    [CampoFiltroHelp2] NVARCHAR(255) NULL,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [EsAvanzada] NVARCHAR(255) NULL,
    [FiltroCadenaHelp2] NVARCHAR(255) NULL,
    [Help1Id] INT NULL,
    [Help2Id] INT NULL,
    [IsPublic] BIT NULL,
    [Name] NVARCHAR(255) NULL,
    [SeguimientoAlTerminar] BIT NULL,
    [ValorFiltroHelp2] NVARCHAR(255) NULL
);
-- semaphores
CREATE TABLE dbSemaphoreConfig (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [DescriptionGreen] NVARCHAR(255) NULL,
    [DescriptionRed] NVARCHAR(255) NULL,
    [DescriptionYellow] NVARCHAR(255) NULL,
    [Name] NVARCHAR(255) NULL,
    [PrincipalReportId] INT NULL,
    [ReportGreenId] INT NULL,
    [ReportRedId] INT NULL,
    [ReportYellowId] INT NULL,
    [ScheduleId] INT NULL,
    [UsarAgenda] BIT NULL
);
-- subsets
CREATE TABLE dbSubset (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AllowDelete] BIT NULL,
    [AllowEdit] BIT NULL,
    [AllowEditOnGrid] BIT NULL,
    [AllowNew] BIT NULL,
    [Code] NVARCHAR(255) NULL,
    [DisplayEmailButton] BIT NULL,
    [DisplayExcelButton] BIT NULL,
    [DisplayPreviewButton] BIT NULL,
    [IdCicloDeFirmas] INT NULL,
    [MultiSelect] BIT NULL,
    [ReadOnly] BIT NULL,
    [SourceId] INT NULL,
    [SourceType] INT NULL,
    [Title] NVARCHAR(255) NULL
);
-- template filters
CREATE TABLE dbTemplateFilters (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [TemplateId] INT NULL,
    [FilterDescription] NVARCHAR(255) NULL,
    [FilterSelection] NVARCHAR(MAX) NULL,
    [FilterCollection] INT NULL
);
-- template filter conditions
CREATE TABLE dbTemplateFilters_Detail (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [FilterId] INT NULL,
    [FieldName] NVARCHAR(255) NULL,
    [FieldDescription] NVARCHAR(255) NULL,
    [FieldBookType] NVARCHAR(255) NULL,
    [SectionType] NVARCHAR(255) NULL,
    [Operator] NVARCHAR(255) NULL,
    [DefValue] NVARCHAR(255) NULL,
    [VariableName] NVARCHAR(255) NULL,
    [Concatena] NVARCHAR(255) NULL
);
-- catalogue configurations
CREATE TABLE dbCatalogoConfig (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Code] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [IdCatalog] INT NULL,
    [IdTreeConfig] INT NULL,
    [Name] NVARCHAR(255) NULL
);
-- the log
CREATE TABLE dbBitacora (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [LogDate] DATETIME NULL,
    [LogType] INT NULL,
    [Message] NVARCHAR(MAX) NULL,
    [UserId] INT NULL
);
-- ribbon groups and buttons
CREATE TABLE dbRIBBON (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Descripcion] NVARCHAR(255) NULL,
    [ItemType] INT NULL,
    [MenuOptionId] INT NULL,
    [Order] INT NULL,
    [ParentId] INT NULL,
    [ProgramCode] NVARCHAR(255) NULL
);
-- client configuration
CREATE TABLE dbEstuderConfiguration (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [AdministratorEmail] NVARCHAR(255) NULL,
    [IsProxy] BIT NULL,
    [ProxyLogin] NVARCHAR(255) NULL,
    [ProxyPass] NVARCHAR(255) NULL,
    [ProxyPort] INT NULL,
    [ProxyServer] NVARCHAR(255) NULL,
    [SmtpLogin] NVARCHAR(255) NULL,
    [SmtpPass] NVARCHAR(255) NULL,
    [SmtpPort] INT NULL,
    [SmtpSSL] BIT NULL,
    [SmtpServer] NVARCHAR(255) NULL,
    BackgroundImage VARBINARY(MAX) NULL
);
-- mail goes to the local SMTP sink (stubs/Smtp, started on port 2525)
INSERT INTO dbEstuderConfiguration (SmtpServer, SmtpPort, SmtpSSL, IsProxy) VALUES ('127.0.0.1', 2525, 0, 0);
-- installed satellites
CREATE TABLE dbSatellites (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [IsActive] BIT NULL,
    [ProgramCode] NVARCHAR(255) NULL,
    [Version] NVARCHAR(255) NULL
);
-- subset processes, attached files, OLAP cubes, session variables
CREATE TABLE dbSubsetProcess (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [SubsetId] INT NULL,
    [ProcessName] NVARCHAR(255) NULL,
    [FullPath] NVARCHAR(255) NULL,
    [Parameters] NVARCHAR(255) NULL,
    [UpdateAfterExecution] BIT NULL,
    [Visible] BIT NULL
);
CREATE TABLE dbFileAttach (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [ProgramSec] NVARCHAR(100) NULL,
    [IdSec] INT NULL,
    [AttachDate] DATETIME NULL,
    [FileName] NVARCHAR(255) NULL,
    [FileData] VARBINARY(MAX) NULL
);
CREATE TABLE dbOLAPCube (
    Id INT IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] NVARCHAR(255) NULL,
    [Description] NVARCHAR(255) NULL,
    [ReportSourceId] INT NULL,
    [AllowExportExcel] BIT NULL,
    [AllowPrintPreview] BIT NULL
);
CREATE TABLE dbSESS_VARS (
    [SessionId] NVARCHAR(50) NOT NULL,
    [VarName] NVARCHAR(100) NOT NULL,
    [VarValue] NVARCHAR(MAX) NULL
);
