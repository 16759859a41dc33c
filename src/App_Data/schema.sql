-- Schema of the service's database (SQL Server DDL), built fresh by the SQL Server stand-in
CREATE TABLE petcschedule (
    dayoftheweek INT,
    timefrom TIME,
    timeto TIME
);
CREATE TABLE petcactivationcodes (
    activationcode NVARCHAR(100),
    used INT DEFAULT 0,
    issued INT DEFAULT 0,
    issuedto INT
);
CREATE TABLE petcpc (
    pcid INT IDENTITY(1,1) PRIMARY KEY,
    etcno INT,
    harddiskid NVARCHAR(255),
    networkcardid NVARCHAR(255),
    activationcode NVARCHAR(100),
    disabled INT DEFAULT 0,
    camid INT,
    eesetting NVARCHAR(255),
    tester1 NVARCHAR(255),
    tester2 NVARCHAR(255),
    mitape INT,
    maxtransactionsperday INT
);
CREATE TABLE users (
    fullname NVARCHAR(150),
    username NVARCHAR(100),
    password NVARCHAR(100),
    etcno INT
);
CREATE TABLE tblconfig (
    etcno INT,
    IsDisabled INT DEFAULT 0,
    IsHardValidation INT DEFAULT 0,
    HasSearching INT DEFAULT 0,
    IsWindowsDisabled INT DEFAULT 0
);
CREATE TABLE etcinfo (
    etcno INT,
    etcname NVARCHAR(255),
    etcadd NVARCHAR(255),
    authnumber NVARCHAR(100),
    auth_date DATETIME,
    expired_date DATETIME,
    Dti_expired DATETIME,
    etcint NVARCHAR(50),
    region NVARCHAR(50)
);
CREATE TABLE tblregion (
    REG_NUM NVARCHAR(50),
    REG_CODE NVARCHAR(50)
);
CREATE TABLE etcinfo_dtl (
    RECID INT IDENTITY(1,1) PRIMARY KEY,
    etcno INT,
    board NVARCHAR(255),
    machine NVARCHAR(255),
    fuel_type NVARCHAR(50)
);
CREATE TABLE tblpetc_log (
    logdate DATE,
    dtelogin DATETIME,
    dtelogout DATETIME,
    petc_etcno INT,
    petc_etcname NVARCHAR(255),
    Computername NVARCHAR(255),
    HardiskSerial NVARCHAR(255),
    Status NVARCHAR(20)
);
CREATE TABLE tblconfig_dtl (
    etcno INT,
    Computername NVARCHAR(255),
    Disabled INT DEFAULT 0
);
CREATE TABLE tblmachine2 (
    etcno INT,
    Computername NVARCHAR(255),
    Origfilename NVARCHAR(255),
    productname NVARCHAR(255),
    productversion NVARCHAR(100),
    filepath NVARCHAR(255),
    Active INT
);
CREATE TABLE tblmodel (
    dscmodel NVARCHAR(100)
);
CREATE TABLE tblmodel2 (
    petcno INT,
    dscmodel NVARCHAR(100),
    swiupdated INT DEFAULT 0
);
CREATE TABLE tblseries (
    idseries INT IDENTITY(1,1) PRIMARY KEY,
    dscseries NVARCHAR(100)
);
CREATE TABLE tblcolor (
    idcolor INT IDENTITY(1,1) PRIMARY KEY,
    dsccolor NVARCHAR(100)
);
CREATE TABLE tblmake (
    idmake INT IDENTITY(1,1) PRIMARY KEY,
    noMake NVARCHAR(50),
    dscmake NVARCHAR(100)
);
CREATE TABLE tblmvtype2 (
    petcno INT,
    dscmvtype NVARCHAR(100),
    swiupdated INT DEFAULT 0
);
CREATE TABLE tblconnection (
    connectionid INT IDENTITY(1,1) PRIMARY KEY,
    connectionname NVARCHAR(100),
    connectionstring NVARCHAR(500),
    isactive INT DEFAULT 0
);
CREATE TABLE tblitname (
    etcno INT,
    name NVARCHAR(255)
);
CREATE TABLE tblconduct (
    idconduct INT IDENTITY(1,1) PRIMARY KEY,
    etcno INT,
    TESDANum NVARCHAR(50),
    firstconduct NVARCHAR(100),
    lastconduct NVARCHAR(100),
    expiration_date DATETIME,
    lto_expired DATETIME,
    swidisable INT DEFAULT 0
);
CREATE TABLE tbl_lib_updates (
    RecID INT IDENTITY(1,1) PRIMARY KEY,
    PETC_NO INT,
    lib_number NVARCHAR(100),
    lib_Desc NVARCHAR(255),
    swi_updated INT DEFAULT 0
);
CREATE TABLE newcarinfo (
    etcno INT,
    idtrans INT,
    dteapply NVARCHAR(100),
    plate_no NVARCHAR(50),
    mv_file_no NVARCHAR(50),
    cr_no NVARCHAR(50),
    or_no NVARCHAR(50),
    swicompany INT,
    organization NVARCHAR(255),
    fname NVARCHAR(100),
    mname NVARCHAR(100),
    lname NVARCHAR(100),
    owner_address NVARCHAR(255),
    swimotor INT,
    vehicle_model INT,
    engine_no NVARCHAR(100),
    chassis_no NVARCHAR(100),
    make NVARCHAR(100),
    classification NVARCHAR(100),
    notype NVARCHAR(50),
    color NVARCHAR(50),
    gross_mv_weight NVARCHAR(50),
    petc_accr_no NVARCHAR(100),
    date_first_reg NVARCHAR(100),
    typtrans NVARCHAR(50),
    typdevice NVARCHAR(50),
    recstatus INT,
    notest NVARCHAR(50),
    noconduct NVARCHAR(50),
    test_ave_d FLOAT,
    test_co FLOAT,
    test_hc FLOAT,
    test_co2 FLOAT,
    TEST_O2 FLOAT,
    test_temp FLOAT,
    test_n FLOAT,
    rpm FLOAT,
    datetime_tested DATETIME,
    petc_result NVARCHAR(50),
    fuel_type NVARCHAR(50),
    diesel_type NVARCHAR(50),
    vehicle_series NVARCHAR(100),
    test_purpose NVARCHAR(100),
    cec_number NVARCHAR(50),
    fld13 NVARCHAR(255),
    retest INT,
    reprint INT,
    region_code NVARCHAR(50),
    operator NVARCHAR(100),
    tesda NVARCHAR(50),
    fld1 NVARCHAR(255),
    fld2 NVARCHAR(255),
    fld3 NVARCHAR(255),
    fld5 NVARCHAR(255),
    fld7 NVARCHAR(255),
    fld8 NVARCHAR(255),
    fld9 NVARCHAR(255),
    fld10 NVARCHAR(255),
    mv_type NVARCHAR(100),
    g1 INT,
    g2 INT,
    g3 INT,
    datetime_uploaded DATETIME,
    g10 INT,
    g9 INT,
    macaddress NVARCHAR(100),
    municipal_code NVARCHAR(50),
    barangay_code NVARCHAR(50),
    province_code NVARCHAR(50),
    oth_barangay NVARCHAR(255),
    oth_municipal NVARCHAR(255),
    oth_province NVARCHAR(255),
    IMAGE NVARCHAR(MAX),
    a5 INT,
    authentication_no NVARCHAR(100),
    statuscode INT,
    statusdesc NVARCHAR(255)
);
CREATE TABLE petcdb (
    lname NVARCHAR(100),
    mname NVARCHAR(100),
    fname NVARCHAR(100),
    swicompany INT,
    organization NVARCHAR(255),
    plate_no NVARCHAR(50),
    mv_file_no NVARCHAR(50),
    chassis_no NVARCHAR(100),
    engine_no NVARCHAR(100),
    mv_type NVARCHAR(100),
    make NVARCHAR(100),
    fuel_type NVARCHAR(50),
    color NVARCHAR(50),
    classification NVARCHAR(100),
    vehicle_model INT,
    vehicle_series NVARCHAR(100),
    date_first_reg NVARCHAR(100),
    cr_no NVARCHAR(50),
    or_no NVARCHAR(50),
    or_type NVARCHAR(50),
    cec_number NVARCHAR(50),
    petc_accr_no NVARCHAR(100),
    datetime_tested DATETIME,
    test_purpose NVARCHAR(100),
    test_ave_d FLOAT,
    test_co FLOAT,
    test_hc FLOAT,
    TEST_O2 FLOAT,
    test_co2 FLOAT,
    rpm FLOAT,
    petc_result NVARCHAR(50),
    region_code NVARCHAR(50),
    DISTRICT_CODE NVARCHAR(50),
    owner_address NVARCHAR(255),
    BODY_TYPE NVARCHAR(50),
    diesel_type NVARCHAR(50),
    gross_mv_weight NVARCHAR(50),
    TESDA NVARCHAR(50),
    TECHNICIAN NVARCHAR(100),
    reprint INT,
    retest INT,
    REBUILT NVARCHAR(255),
    TRAN_ID INT,
    STATUSCODE INT,
    STATUSDESC NVARCHAR(255),
    DENR_RESULT NVARCHAR(50),
    DATETIME_UPLOADED DATETIME,
    AUTHENTICATION_NO NVARCHAR(100),
    REMARKS NVARCHAR(255),
    GAMMAID NVARCHAR(50),
    IMAGE_FILENAME NVARCHAR(MAX),
    PETC_CODE NVARCHAR(50),
    TERMINALNO INT,
    REQUESTSTATUS INT,
    EMISSIONDEVICE INT,
    SWICATALYTIC INT,
    PAYMENTTYPE NVARCHAR(50),
    PETCDISCOUNT DECIMAL(18,2),
    PETCREFUND DECIMAL(18,2),
    UPLOADED INT,
    DOWNLOADED INT,
    PETC_DATE_INSERTED NVARCHAR(100),
    SWI_MOTOR INT,
    COMPUTERNAME NVARCHAR(255),
    TEMP_NO NVARCHAR(50),
    CAPTURE_PICTURE NVARCHAR(MAX)
);
CREATE TABLE tblphoto (
    recordid INT IDENTITY(1,1) PRIMARY KEY,
    numplate NVARCHAR(50),
    etcno INT,
    idtrans INT,
    strPic NVARCHAR(MAX),
    dteCreated NVARCHAR(100),
    picpath NVARCHAR(255),
    a1 NVARCHAR(255),
    a2 NVARCHAR(255),
    cec NVARCHAR(50)
);
CREATE TABLE tblmiddle (
    etcno INT,
    idtrans INT,
    numplate NVARCHAR(50),
    mv_fileno NVARCHAR(50),
    cec_no NVARCHAR(50),
    vehicle_denomination NVARCHAR(100),
    FUELTYPE NVARCHAR(50),
    DENR_RESULT NVARCHAR(50),
    Datetime_inserted DATETIME,
    statuscode INT,
    statusdesc NVARCHAR(255),
    cdeconfirm NVARCHAR(100),
    swi_etc INT DEFAULT 0
);
CREATE TABLE lto (
    RECID INT IDENTITY(1,1) PRIMARY KEY,
    plate_no NVARCHAR(50),
    MV_FILE_NO NVARCHAR(50),
    mv_owner NVARCHAR(255),
    chassis_no NVARCHAR(100),
    engine_no NVARCHAR(100),
    make NVARCHAR(100),
    fuel_type NVARCHAR(50),
    color NVARCHAR(50),
    Classification NVARCHAR(100),
    year_model NVARCHAR(20)
);
CREATE TABLE alldata (
    recid INT IDENTITY(1,1) PRIMARY KEY,
    LNAME NVARCHAR(100),
    FNAME NVARCHAR(100),
    MNAME NVARCHAR(100),
    ORGANIZATION NVARCHAR(255),
    PLATE_NO NVARCHAR(50),
    MV_FILE_NO NVARCHAR(50),
    chassis_no NVARCHAR(100),
    engine_no NVARCHAR(100),
    mv_type NVARCHAR(100),
    make NVARCHAR(100),
    fuel_type NVARCHAR(50),
    color NVARCHAR(50),
    Classification NVARCHAR(100),
    vehicle_model NVARCHAR(20),
    Vehicle_series NVARCHAR(100),
    DATE_FIRST_REG NVARCHAR(100),
    cr_no NVARCHAR(50),
    or_no NVARCHAR(50),
    body_type NVARCHAR(50),
    rebuilt NVARCHAR(50),
    net_mv_capacity NVARCHAR(50),
    GROSS_MV_WEIGHT NVARCHAR(50)
);
CREATE TABLE qf (
    AInc INT IDENTITY(1,1) PRIMARY KEY,
    LNAME NVARCHAR(100),
    FNAME NVARCHAR(100),
    MNAME NVARCHAR(100),
    ORGANIZATION NVARCHAR(255),
    PLATE_NO NVARCHAR(50),
    MV_FILE_NO NVARCHAR(50),
    chassis_no NVARCHAR(100),
    engine_no NVARCHAR(100),
    mv_type NVARCHAR(100),
    make NVARCHAR(100),
    FUEL NVARCHAR(50),
    color NVARCHAR(50),
    Classification NVARCHAR(100),
    vehicle_model NVARCHAR(20),
    Vehicle_series NVARCHAR(100),
    DATE_FIRST_REG NVARCHAR(100),
    net_capacity NVARCHAR(50),
    GROSS_MV_WEIGHT NVARCHAR(50)
);
CREATE TABLE petcapps (
    appid INT IDENTITY(1,1) PRIMARY KEY,
    appkey NVARCHAR(100),
    disabled INT DEFAULT 0
);
CREATE TABLE petcappversions (
    appversionid INT IDENTITY(1,1) PRIMARY KEY,
    appid INT,
    version NVARCHAR(50),
    disabled INT DEFAULT 0
);
CREATE TABLE petcusers (
    username NVARCHAR(100),
    pw NVARCHAR(100),
    etcno INT,
    userrole INT,
    disabled INT DEFAULT 0
);
CREATE TABLE petcop (
    etcno INT,
    lname NVARCHAR(100),
    fname NVARCHAR(100),
    mname NVARCHAR(100),
    tesdaexpiry DATETIME,
    MVECT_ExpiryDate DATETIME,
    disabled INT DEFAULT 0
);
CREATE TABLE loginsession (
    etcno INT,
    pcid INT,
    username NVARCHAR(100),
    usersession NVARCHAR(255),
    ipaddress NVARCHAR(100),
    appversionid INT,
    logintimestamp DATETIME
);
CREATE TABLE petc (
    etcno INT,
    groupid INT,
    disabled INT DEFAULT 0,
    DOTCLTO_StartDate DATETIME,
    DOTCLTO_ExpiryDate DATETIME,
    DTI_StartDate DATETIME,
    DTI_ExpiryDate DATETIME
);
CREATE TABLE petcgroups (
    groupid INT IDENTITY(1,1) PRIMARY KEY,
    disabled INT DEFAULT 0
);
