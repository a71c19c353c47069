-- Inventory database of SOLMEREN-Deploy (SQL Server, T-SQL): every table and column that the SQL
-- of site/SOLMEREN.vb and the pages names. Identity keys where the code reads them back.

CREATE TABLE Purchases (
    Purchases_ID INT IDENTITY(1,1) PRIMARY KEY,
    [Date] DATETIME,
    Purchaser NVARCHAR(255),
    Units INT,
    CostTotal MONEY,
    WarrantyMonths INT
);

CREATE TABLE Manufacturers (
    Manufacturers_ID INT IDENTITY(1,1) PRIMARY KEY,
    Manufacturer_Name NVARCHAR(255) NOT NULL,
    CONSTRAINT Unique_Manufacturer UNIQUE (Manufacturer_Name)
);

CREATE TABLE OperatingSystems (
    OperatingSystems_ID INT IDENTITY(1,1) PRIMARY KEY,
    OSName NVARCHAR(255),
    ServicePack NVARCHAR(255),
    OSArchitecture NVARCHAR(255),
    OSVersion NVARCHAR(255),
    OSReleaseID NVARCHAR(255)
);

CREATE TABLE Systems (
    Systems_ID INT IDENTITY(1,1) PRIMARY KEY,
    Purchases_ID INT,
    SystemName NVARCHAR(255),
    First_ScanTime DATETIME,
    Last_ScanTime DATETIME,
    ChassisType NVARCHAR(255),
    OS_Description NVARCHAR(4000),
    AD_Description NVARCHAR(4000),
    DomainRole NVARCHAR(255),
    Manufacturers_ID INT,
    OperatingSystems_ID INT,
    Serial NVARCHAR(255),
    ProductKey NVARCHAR(255),
    ProductKeyOEM NVARCHAR(255),
    Model NVARCHAR(255),
    IEVersion NVARCHAR(255),
    Version NVARCHAR(255),
    Memory NVARCHAR(255),
    MemoryMax NVARCHAR(255),
    MemoryBanks NVARCHAR(255),
    MemoryBanks_Used NVARCHAR(255),
    MemoryBanks_Free NVARCHAR(255),
    OperatingSystem NVARCHAR(255),
    OSArchitecture NVARCHAR(255),
    OSVersion NVARCHAR(255),
    OSReleaseID NVARCHAR(255),
    ServicePack NVARCHAR(255)
);

CREATE TABLE Certificates (
    Certificates_ID INT IDENTITY(1,1) PRIMARY KEY,
    Systems_ID INT,
    Serial NVARCHAR(255),
    Subject NVARCHAR(4000),
    Revoked BIT,
    Issuer NVARCHAR(4000),
    Issued DATETIME,
    ValidFrom DATETIME,
    ValidTo DATETIME
);

CREATE TABLE Software (
    Software_ID INT IDENTITY(1,1) PRIMARY KEY,
    Manufacturers_ID INT,
    ProductCode NVARCHAR(4000),
    DisplayName NVARCHAR(4000),
    DisplayVersion NVARCHAR(255),
    UninstallString NVARCHAR(4000),
    IsUpdate BIT,
    IsSystemComponent BIT
);

CREATE TABLE Systems_Software (
    Systems_Software_ID INT IDENTITY(1,1) PRIMARY KEY,
    Systems_ID INT,
    Software_ID INT,
    First_ScanTime DATETIME,
    Last_ScanTime DATETIME,
    InstallDate NVARCHAR(255),
    InstallLocation NVARCHAR(4000),
    InstallSource NVARCHAR(4000),
    LocalInstallSource NVARCHAR(4000),
    UninstallString NVARCHAR(4000),
    Profile NVARCHAR(4000),
    Active BIT
);

CREATE TABLE Systems_Software_Updates (
    Systems_Software_Updates_ID INT IDENTITY(1,1) PRIMARY KEY,
    Systems_ID INT,
    Software_ID INT,
    ParentSoftware_ID INT,
    Systems_Software_ID INT,
    First_ScanTime DATETIME,
    Last_ScanTime DATETIME,
    InstallDate NVARCHAR(255),
    InstallLocation NVARCHAR(4000),
    InstallSource NVARCHAR(4000),
    LocalInstallSource NVARCHAR(4000),
    UninstallString NVARCHAR(4000),
    Profile NVARCHAR(4000),
    Active BIT
);

CREATE TABLE Features (
    Features_ID INT IDENTITY(1,1) PRIMARY KEY,
    FeatureName NVARCHAR(255),
    DisplayName NVARCHAR(4000)
);

CREATE TABLE Systems_Features (
    Systems_ID INT,
    Features_ID INT,
    InstallState NVARCHAR(255),
    Status NVARCHAR(255)
);

CREATE TABLE LogicalDisks (
    Systems_ID INT,
    DeviceID NVARCHAR(255),
    IsSystemDrive BIT,
    FileSystem NVARCHAR(255),
    Size INT,
    FreeSpace INT,
    ScanDate DATE
);

CREATE TABLE HW_BaseBoards (
    Systems_ID INT,
    Manufacturers_ID INT,
    Description NVARCHAR(4000),
    Product NVARCHAR(255),
    Version NVARCHAR(255),
    SerialNumber NVARCHAR(255)
);

CREATE TABLE HW_Batteries (
    Systems_ID INT,
    Manufacturers_ID INT,
    Description NVARCHAR(4000),
    DeviceID NVARCHAR(255),
    Chemistry NVARCHAR(255),
    Voltage NVARCHAR(255)
);

CREATE TABLE HW_BIOS (
    Systems_ID INT,
    Manufacturers_ID INT,
    Description NVARCHAR(4000),
    Serial NVARCHAR(255),
    Version NVARCHAR(255)
);

CREATE TABLE HW_Enclosures (
    Systems_ID INT,
    Manufacturers_ID INT,
    Description NVARCHAR(4000),
    ChassisType NVARCHAR(255),
    LockPresent NVARCHAR(255),
    SerialNumber NVARCHAR(255),
    ServicePhilosophy NVARCHAR(255)
);

CREATE TABLE HW_KeyBoards (
    Systems_ID INT,
    Manufacturers_ID INT,
    Description NVARCHAR(4000),
    Layout NVARCHAR(255),
    NumberOfFunctionKeys NVARCHAR(255)
);

CREATE TABLE HW_MemDevices (
    Systems_ID INT,
    Manufacturers_ID INT,
    Description NVARCHAR(4000),
    PartNumber NVARCHAR(255),
    BankLabel NVARCHAR(255),
    Size INT,
    Speed NVARCHAR(255),
    FormFactor NVARCHAR(255),
    MemoryType NVARCHAR(255),
    DataWidth NVARCHAR(255),
    DeviceLocator NVARCHAR(255)
);

CREATE TABLE HW_NetworkAdapters (
    Systems_ID INT,
    Manufacturers_ID INT,
    Description NVARCHAR(4000),
    IP_Enabled NVARCHAR(255),
    MAC NVARCHAR(255),
    IPv4_Address NVARCHAR(255),
    IPv6_Address NVARCHAR(255),
    IPv4_Subnet NVARCHAR(255),
    IPv6_Subnet NVARCHAR(255),
    IP_Default_Gateway NVARCHAR(255),
    IP_Gateway_Cost_Metric NVARCHAR(255),
    DHCP_Enabled NVARCHAR(255),
    DHCP_Server NVARCHAR(255),
    DHCP_LeaseObtained NVARCHAR(255),
    DHCP_LeaseExpired NVARCHAR(255),
    Netbios_Options NVARCHAR(255),
    DNS_Domain NVARCHAR(255),
    DNS_Hostname NVARCHAR(255),
    DNS_Primary NVARCHAR(255),
    DNS_Secondary NVARCHAR(255),
    DNS_Tertiary NVARCHAR(255),
    DNS_DomainSuffixSearchOrder NVARCHAR(4000),
    DNS_Enabled_For_WINS NVARCHAR(255),
    DNS_Enabled_Domain_Registration NVARCHAR(255),
    DNS_Enabled_Full_Registration NVARCHAR(255),
    WINS_Enable_LMHosts NVARCHAR(255),
    WINS_Primary NVARCHAR(255),
    WINS_Secondary NVARCHAR(255),
    Database_Path NVARCHAR(255),
    IP_Filter_Security_Enabled NVARCHAR(255),
    Tcp_Window_Size NVARCHAR(255)
);

CREATE TABLE HW_OnBoardDevices (
    Systems_ID INT,
    Manufacturers_ID INT,
    Description NVARCHAR(4000),
    PartNumber NVARCHAR(255),
    DeviceType NVARCHAR(255),
    SKUNumber NVARCHAR(255)
);

CREATE TABLE HW_ParallelPorts (
    Systems_ID INT,
    Manufacturers_ID INT,
    Description NVARCHAR(4000),
    DeviceID NVARCHAR(255)
);

CREATE TABLE HW_PhysicalDisks (
    Systems_ID INT,
    Manufacturers_ID INT,
    Name NVARCHAR(255),
    Description NVARCHAR(4000),
    Manufacturer NVARCHAR(255),
    Model NVARCHAR(255),
    SerialNumber NVARCHAR(255),
    FirmwareRevision NVARCHAR(255),
    DeviceID NVARCHAR(255),
    ConfigManagerErrorCode NVARCHAR(255),
    [Index] NVARCHAR(255),
    InterfaceType NVARCHAR(255),
    MediaType NVARCHAR(255),
    Partitions NVARCHAR(255),
    PNPDeviceID NVARCHAR(4000),
    SCSIBus NVARCHAR(255),
    SCSILogicalUnit NVARCHAR(255),
    SCSIPort NVARCHAR(255),
    SCSITargetId NVARCHAR(255),
    Signature NVARCHAR(255),
    Size INT,
    Status NVARCHAR(255),
    TotalCylinders NVARCHAR(255),
    TotalHeads NVARCHAR(255),
    TotalSectors NVARCHAR(255),
    TotalTracks NVARCHAR(255),
    TracksPerCylinder NVARCHAR(255),
    SectorsPerTrack NVARCHAR(255)
);

CREATE TABLE HW_Processors (
    Systems_ID INT,
    Manufacturers_ID INT,
    Name NVARCHAR(255),
    Description NVARCHAR(4000),
    DeviceID NVARCHAR(255),
    ProcessorID NVARCHAR(255),
    Version NVARCHAR(255),
    Revision NVARCHAR(255),
    AddressWidth NVARCHAR(255),
    Architecture NVARCHAR(255),
    NumberOfCores NVARCHAR(255),
    NumberOfLogicalProcessors NVARCHAR(255),
    Availability NVARCHAR(255),
    ErrorCode NVARCHAR(255),
    Status NVARCHAR(255),
    CurrentClockSpeed NVARCHAR(255),
    MaximumClockSpeed NVARCHAR(255),
    ExternalClockSpeed NVARCHAR(255),
    DataWidth NVARCHAR(255),
    Family NVARCHAR(255),
    L2CacheSize NVARCHAR(255),
    L2CacheSpeed NVARCHAR(255),
    L3CacheSize NVARCHAR(255),
    L3CacheSpeed NVARCHAR(255),
    Level NVARCHAR(255),
    ProcessorType NVARCHAR(255),
    Role NVARCHAR(255),
    SocketDesignation NVARCHAR(255)
);

CREATE TABLE HW_SerialPorts (
    Systems_ID INT,
    Manufacturers_ID INT,
    Description NVARCHAR(4000),
    DeviceID NVARCHAR(255),
    ProviderType NVARCHAR(255)
);

CREATE TABLE HW_SoundCards (
    Systems_ID INT,
    Manufacturers_ID INT,
    Description NVARCHAR(4000),
    ProductName NVARCHAR(255)
);

CREATE TABLE HW_VideoAdapters (
    Systems_ID INT,
    Manufacturers_ID INT,
    Description NVARCHAR(4000),
    AdapterCompatibility NVARCHAR(255),
    AdapterRAM NVARCHAR(255),
    AdapterDAC_Type NVARCHAR(255),
    DriverVersion NVARCHAR(255),
    DriverDate NVARCHAR(255),
    DriverFiles NVARCHAR(4000),
    VideoMode NVARCHAR(255),
    VideoProcessor NVARCHAR(255)
);

CREATE TABLE Users (
    Users_ID INT IDENTITY(1,1) PRIMARY KEY,
    UserName NVARCHAR(255),
    DomainName NVARCHAR(255),
    First_ScanTime DATETIME,
    Last_ScanTime DATETIME
);

CREATE TABLE Systems_Users (
    Systems_ID INT,
    Users_ID INT,
    Affinity_Code NVARCHAR(255),
    Affinity_Time DATETIME,
    First_ScanTime DATETIME,
    Last_ScanTime DATETIME
);

CREATE TABLE Tasks (
    Tasks_ID INT IDENTITY(1,1) PRIMARY KEY,
    Name NVARCHAR(255),
    Description NVARCHAR(4000)
);

CREATE TABLE Systems_TaskActions (
    Systems_ID INT,
    Tasks_ID INT,
    ItemName NVARCHAR(255),
    ItemDescription NVARCHAR(4000),
    Action NVARCHAR(255),
    ExitCode NVARCHAR(255),
    ExitString NVARCHAR(4000),
    StartTime NVARCHAR(255),
    EndTime NVARCHAR(255)
);

CREATE TABLE WU (
    WU_ID INT IDENTITY(1,1) PRIMARY KEY,
    Update_ID NVARCHAR(255),
    Revision NVARCHAR(255),
    Title NVARCHAR(4000),
    Category NVARCHAR(255),
    LastDeploymentChangeTime DATETIME,
    Description NVARCHAR(4000),
    KBArticles NVARCHAR(4000),
    SupportUrl NVARCHAR(4000),
    MoreInfoUrl NVARCHAR(4000)
);

CREATE TABLE Systems_WU (
    Systems_ID INT,
    WU_ID INT,
    Deadline NVARCHAR(255),
    IsInstalled BIT,
    IsManagedServer BIT,
    IsWindowsUpdate BIT
);

CREATE TABLE WU_History (
    Systems_ID INT,
    WU_ID INT,
    ActionTime DATETIME,
    Operation INT,
    OperationText NVARCHAR(255),
    HResult NVARCHAR(255),
    SourceServerType INT,
    ServerTypeText NVARCHAR(255)
);
