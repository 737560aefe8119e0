-- GALROVIK database schema, in SQL Server's own DDL (runs with sqlcmd on a real server).
-- The tables that the program reads and writes; ZFP_PersonFace, ZFP_BioTemplate, ZFP_TimeAll
-- and ZFM_Machine's FaceCount and Pv/Max columns are made by the program itself.
CREATE TABLE [REG_Machine](
	[SN] [nvarchar](50) NOT NULL,
	[TDBName] [nvarchar](100) NULL,
	[ServerName] [nvarchar](100) NULL,
	[UserID] [nvarchar](100) NULL,
	[PWD] [nvarchar](100) NULL,
	[Status] [int] NULL,
	CONSTRAINT [PK_REG_Machine] PRIMARY KEY CLUSTERED ([SN] ASC) ON [PRIMARY]
) ON [PRIMARY]

CREATE TABLE [ZFM_Machine](
	[MachID] [int] IDENTITY(1,1) NOT NULL,
	[MachName] [nvarchar](100) NULL,
	[SN] [nvarchar](50) NULL,
	[SN_Code] [nvarchar](255) NULL,
	[Last_Time] [datetime] NULL,
	[ATTLOGStamp] [nvarchar](50) NULL,
	[OPERLOGStamp] [nvarchar](50) NULL,
	[PHOTOStamp] [nvarchar](50) NULL,
	[USERINFOStamp] [nvarchar](50) NULL,
	[chkNewFW] [bit] NOT NULL CONSTRAINT [DF_ZFM_Machine_chkNewFW] DEFAULT ((0)),
	[FWVersion] [nvarchar](100) NULL,
	[TransactionCount] [int] NULL,
	[FPCount] [int] NULL,
	[UserCount] [int] NULL,
	[MainTime] [nvarchar](50) NULL,
	[FlashSize] [int] NULL,
	[FreeFlashSize] [int] NULL,
	[Language] [nvarchar](50) NULL,
	[IPAddress] [nvarchar](50) NULL,
	CONSTRAINT [PK_ZFM_Machine] PRIMARY KEY CLUSTERED ([MachID] ASC) ON [PRIMARY]
) ON [PRIMARY]

CREATE TABLE [ZFP_CommanManchine](
	[Cmd_ID] [int] IDENTITY(1,1) NOT NULL,
	[MachID] [int] NULL,
	[CmdContent] [nvarchar](max) NULL,
	[CmdCommitTime] [datetime] NULL CONSTRAINT [DF_ZFP_CommanManchine_CmdCommitTime] DEFAULT (getdate()),
	[CmdTransTime] [datetime] NULL,
	[CmdOverTime] [datetime] NULL,
	[CmdReturn] [nvarchar](50) NULL,
	[User_id] [int] NULL,
	CONSTRAINT [PK_WFP_CommanManchine] PRIMARY KEY CLUSTERED ([Cmd_ID] ASC) ON [PRIMARY]
) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]

CREATE NONCLUSTERED INDEX [IX_ZFP_CommanManchine] ON [ZFP_CommanManchine] ([MachID] ASC, [CmdTransTime] ASC) ON [PRIMARY]

CREATE TABLE [ZFP_TimeInOut](
	[PersonCardID] [numeric](18, 0) NOT NULL,
	[MachID] [int] NOT NULL,
	[TimeInout] [datetime] NOT NULL,
	[InOutMode] [nvarchar](10) NULL,
	[VerifyMode] [int] NULL,
	[WorkCode] [nvarchar](50) NULL
) ON [PRIMARY]

CREATE TABLE [ZFP_Person](
	[PersonID] [numeric](18, 0) NOT NULL,
	[PersonCode] [nvarchar](50) NULL,
	[PersonCardID] [numeric](18, 0) NULL,
	[FnameT] [nvarchar](100) NULL,
	[FnameE] [nvarchar](100) NULL,
	[privilege_] [nvarchar](10) NULL,
	[pass_Word] [nvarchar](50) NULL,
	[CardProx] [nvarchar](50) NULL,
	[group_] [nvarchar](10) NULL,
	[TZ] [nvarchar](50) NULL,
	CONSTRAINT [PK_ZFP_Person] PRIMARY KEY CLUSTERED ([PersonID] ASC) ON [PRIMARY]
) ON [PRIMARY]

CREATE TABLE [ZFP_Person_Machine](
	[PersonCardID] [numeric](18, 0) NOT NULL,
	[MachID] [int] NOT NULL,
	CONSTRAINT [PK_ZFP_Person_Machine] PRIMARY KEY CLUSTERED ([PersonCardID] ASC, [MachID] ASC) ON [PRIMARY]
) ON [PRIMARY]

CREATE TABLE [ZFP_OpLogManchine](
	[MachID] [int] NOT NULL,
	[OPTime] [datetime] NOT NULL,
	[OptypeID] [int] NOT NULL
) ON [PRIMARY]

CREATE TABLE [ZFP_PersonFinger](
	[PersonCardID] [numeric](18, 0) NOT NULL,
	[fingerID] [int] NOT NULL,
	[Template] [ntext] NULL,
	[fingerNo] [int] NULL,
	CONSTRAINT [PK_ZFP_PersonFinger] PRIMARY KEY CLUSTERED ([PersonCardID] ASC, [fingerID] ASC) ON [PRIMARY]
) ON [PRIMARY] TEXTIMAGE_ON [PRIMARY]

CREATE TABLE [ZFP_ShowPhoto](
	[PhotoID] [int] IDENTITY(1,1) NOT NULL,
	[SN] [nvarchar](50) NULL,
	[DateI] [datetime] NULL,
	[PersonCardID] [numeric](18, 0) NULL,
	[PathFile] [nvarchar](255) NULL,
	CONSTRAINT [PK_ZFP_ShowPhoto] PRIMARY KEY CLUSTERED ([PhotoID] ASC) ON [PRIMARY]
) ON [PRIMARY]

CREATE TABLE [ZFP_ExportFormat](
	[ExportID] [int] NOT NULL,
	[FormatText] [nvarchar](50) NULL,
	CONSTRAINT [PK_ZFP_ExportFormat] PRIMARY KEY CLUSTERED ([ExportID] ASC) ON [PRIMARY]
) ON [PRIMARY]

CREATE TABLE [ZFM_Case](
	[Tcase] [int] NOT NULL
) ON [PRIMARY]

CREATE TABLE [ZFM_ConfigServer](
	[id] [int] NOT NULL,
	[Path_server] [nvarchar](255) NULL,
	[SendLang] [nvarchar](10) NULL,
	[Ck_TigerDB] [bit] NOT NULL CONSTRAINT [DF_ZFM_ConfigServer_Ck_TigerDB] DEFAULT ((0)),
	[Ck_LineNotify] [bit] NOT NULL CONSTRAINT [DF_ZFM_ConfigServer_Ck_LineNotify] DEFAULT ((0)),
	CONSTRAINT [PK_ZFM_ConfigServer] PRIMARY KEY CLUSTERED ([id] ASC) ON [PRIMARY]
) ON [PRIMARY]

CREATE TABLE [TGA_LineNotifyID](
	[VB6_ID_Card] [nvarchar](50) NOT NULL,
	[UID] [nvarchar](255) NULL,
	[UIDFinger] [nvarchar](255) NULL,
	[CK_SendFinger] [bit] NOT NULL CONSTRAINT [DF_TGA_LineNotifyID_CK_SendFinger] DEFAULT ((0))
) ON [PRIMARY]

CREATE TABLE [TGA_ConfigNotify](
	[CompanyID] [int] NOT NULL,
	[TigerDataBase] [nvarchar](10) NULL,
	CONSTRAINT [PK_TGA_ConfigNotify] PRIMARY KEY CLUSTERED ([CompanyID] ASC) ON [PRIMARY]
) ON [PRIMARY]
