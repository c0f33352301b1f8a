-- Schema of the hospital database as the treatment-summary page reads it (PostgreSQL).

CREATE TABLE HOSPITAL (
    HO_CODE text PRIMARY KEY,
    HOSPITALNAME text,
    HOSPITALADDRESS text,
    HOSPITALPHONE text,
    HOSPITALEMAIL text
);

CREATE TABLE HOSPITAL_SETTINGS (
    DefaultUnitOfTemp text,
    FtpImagePath text,
    FtpUserName text,
    FtpPassword text,
    EmergencyPhoneNumber text,
    HospitalSlogan text
);

CREATE TABLE USERS (
    US_CODE text PRIMARY KEY,
    USC_NAME text,
    USC_SHORTNAME text,
    HO_CODE text
);

CREATE TABLE PORTAL_SETTINGS (
    HO_CODE text PRIMARY KEY,
    PSC_DEFPORTALUSCODE text
);

CREATE TABLE PATIENT (
    PT_NO text PRIMARY KEY,
    PTC_PTNAME text,
    PTC_LOADD1 text,
    PTC_LOADD2 text,
    PTC_LOADD3 text,
    PTC_LOADD4 text,
    PTC_SEX text,
    PTD_DOB date,
    PTC_DESC text,
    PTC_LOPHONE text,
    PTC_EMAIL text,
    PTC_MOBILE text,
    SOURCEOFINFORMATION text,
    PTC_NATIONALITY text,
    PTC_CIVILCARDNO text,
    RELIGION text,
    REGION text,
    OCCUPATION text,
    MARRITALSTATUS text,
    NEXTOFKIN text,
    KINRELATION text,
    PTD_DATE date
);

CREATE TABLE DOCTOR (
    DO_CODE text PRIMARY KEY,
    SALUTATION text DEFAULT '',
    DOC_NAME text DEFAULT '',
    DOC_QUAL text DEFAULT '',
    DEPT_NAME text DEFAULT '',
    SPECIALITY text DEFAULT '',
    DOC_REGNO text DEFAULT '',
    DOC_PHONE text DEFAULT '',
    DOC_SIGNATURE bytea,
    MAINDOC_CODE text,
    DTC_DESC text
);

CREATE TABLE DOCTOR_SETTINGS (
    DO_CODE text PRIMARY KEY,
    HidePrescriptionColumns boolean DEFAULT false,
    EnableTextSelection boolean DEFAULT false,
    DefaultDocLabel text DEFAULT '',
    HideTreatmentSummHospitalHead text DEFAULT 'N',
    HideTreatmentSummDrHead text DEFAULT 'N',
    DrConsultType text DEFAULT '',
    HideLabresultsInSummary text DEFAULT 'N',
    EnableDuplicatePrescription boolean DEFAULT false
);

CREATE TABLE OP_CONSULT (
    OPN_KEY bigint PRIMARY KEY,
    PT_NO text,
    VISIT_NO text,
    DoctorCode text DEFAULT '',
    VisitDateTime timestamp,
    MLC text DEFAULT '',
    MedicationHistory text DEFAULT '',
    Complaints text DEFAULT '',
    HistoryOfComplaints text DEFAULT '',
    GeneralExam text DEFAULT '',
    LocalExam text DEFAULT '',
    SpecialComments text DEFAULT '',
    HideSplComment text DEFAULT '',
    OtherDiagnosis text DEFAULT '',
    OtherAllergy text DEFAULT '',
    TreatmentSurgeryOtherReports text DEFAULT '',
    TreatmentSurgeryPlan text DEFAULT '',
    TreatmentSurgeryProcedure text DEFAULT '',
    TreatmentSurgeryObservationNotes text DEFAULT '',
    TreatmentSurgeryHandout text DEFAULT '',
    TreatmentSurgeryAnaesthesiaNotes text DEFAULT '',
    Disposal text DEFAULT '',
    DisposalTime text DEFAULT '',
    DisposalRemarks text DEFAULT '',
    OtherPrescriptionAdvices text DEFAULT '',
    PastMedicalHistory text DEFAULT ''
);

CREATE TABLE EMR_COMPEXAM (
    CEX_SLNO serial PRIMARY KEY,
    OPN_KEY bigint,
    PT_NO text,
    COMPEXAMTYPE int,
    DESCRIPTION text DEFAULT '',
    PERIOD numeric DEFAULT 0,
    PERIODTYPE int DEFAULT 0,
    REMARKS text,
    EDC_REPKEY text
);

CREATE TABLE DIAGNOSIS (
    OPN_KEY bigint,
    PT_NO text,
    ICD_CODE text,
    ICD_DESC text,
    ICD_LEVEL int,
    ICD_TYPE int
);

CREATE TABLE VITALS (
    PT_NO text,
    VISIT_NO text,
    ENT_DATE timestamp,
    TEMPERATURE numeric DEFAULT 0,
    PULSE numeric DEFAULT 0,
    RESPIRATION numeric DEFAULT 0,
    SBP numeric DEFAULT 0,
    DBP numeric DEFAULT 0,
    WEIGHT numeric DEFAULT 0,
    HEIGHT numeric DEFAULT 0,
    BMI numeric DEFAULT 0,
    BSA numeric DEFAULT 0,
    HR numeric DEFAULT 0,
    HEADC numeric DEFAULT 0,
    BIRTHWEIGHT numeric DEFAULT 0,
    WAISTC numeric DEFAULT 0,
    HIPC numeric DEFAULT 0,
    MIDARMC numeric DEFAULT 0,
    HEADNECKC numeric DEFAULT 0,
    SPO2 numeric DEFAULT 0,
    CRT numeric DEFAULT 0,
    BGLEVEL numeric DEFAULT 0,
    PAINSCORE numeric DEFAULT 0,
    EWS numeric DEFAULT 0
);

CREATE TABLE INVESTIGATION (
    INV_SLNO serial PRIMARY KEY,
    OPN_KEY bigint,
    IP_NO text,
    VON_SLNO bigint,
    DO_CODE text,
    US_CODE text,
    DESCRIPTION text,
    CPT text,
    QTY int,
    REMARKS text,
    ISFUTUREREQUEST text,
    FUTUREDATE text,
    PROCNAME text,
    REQ_DATE timestamp,
    PROCD_PRIORITY text
);

CREATE TABLE GR_ORDER (
    PT_NO text,
    VISIT_NO text,
    DO_CODE text,
    VSD_DATE timestamp,
    CPT_CODE text,
    ORGANS text,
    PDC_DESC text,
    DIRECTION text,
    TOTALVIEW text,
    CLINICALINFO text,
    INSTRUCTIONS text,
    PDN_RATE numeric
);

CREATE TABLE PRESCRIPTION (
    OPN_KEY bigint,
    SLNO int,
    ITEMCODE text,
    GENERICNAME text,
    MEDICINENAME text,
    DOSAGE numeric,
    UOM text,
    FREQUENCY text,
    ROUTE text,
    PERIOD text,
    PERIODTYPEDESC text,
    REMARKS text,
    MULTIPLEFREQ text,
    EXTERNALMEDICINE text,
    EXTERNALMEDICINECODE text,
    DISCMEDICINE text,
    APPROVAL int DEFAULT 0
);

CREATE TABLE MULTI_DOSAGE (
    OPN_KEY bigint,
    ITEMCODE text,
    EXTMEDCODE text,
    DOSE numeric,
    PERIOD text,
    VSNORDER int,
    ROUTE text,
    FREQUENCY text,
    PERIODTYPEDESC text,
    MDD_SLNO serial,
    UOM text,
    TIMING text,
    REMARKS text
);

CREATE TABLE ER_MEDICATION (
    OPN_KEY bigint,
    EDITTIME timestamp,
    FULLMEDICINENAME text,
    DOSAGE text,
    ROUTE text,
    ORDEREDDOC text,
    CHECKEDBY text,
    GIVENBY text,
    GIVENTIME text
);

CREATE TABLE ER_INFUSION (
    OPN_KEY bigint,
    ORDERDATE text,
    ORDERTIME text,
    FLUIDNAME text,
    INFTIME text,
    ADDITIVES text,
    ORDEREDDRNAME text,
    STARTTIME text,
    ENDTIME text,
    GIVENBY text,
    CHECKEDBY text
);

CREATE TABLE ALLERGY (
    ALG_SLNO serial PRIMARY KEY,
    PT_NO text,
    ALLERGYTYPE text,
    GENERICNAME text,
    MEDICINEITEM text,
    OTHERALLERGY text
);

CREATE TABLE REFERENCE (
    PT_NO text,
    DO_CODE text,
    VISIT_DATE date,
    VREQTODATE text,
    DOCTORTONAME text,
    MHC_DESC text,
    VAPPROVALREQ text,
    VISITTYPE text,
    VISITREMARKS text
);

CREATE TABLE OBSERVATION_NOTE (
    PT_NO text,
    VISIT_NO text,
    DO_CODE text,
    OND_TIME timestamp,
    ONC_OBSERNOTES text
);

CREATE TABLE DISCHARGE (
    PT_NO text,
    VISIT_NO text,
    ODC_DOCODE text,
    ODC_DISDATE timestamp,
    ODC_DISTYPE text,
    ODC_REMARKS text
);

CREATE TABLE DIALYSIS_PRESCRIPTION (
    OPN_KEY bigint,
    DPD_STARTDATE timestamp,
    DFC_DESC text,
    DPN_DRYWEIGHT text,
    DTC_CODE text,
    DTC_DESC text,
    DPN_DURATION text,
    PRC_HEPARENMODEL text,
    ACC_DESC text,
    ACC_TYPE text,
    PRN_DOSAGE numeric DEFAULT 0,
    PRN_INFUICION numeric DEFAULT 0,
    PRN_PUMPSPEED numeric DEFAULT 0,
    PRN_DIALYSATE numeric DEFAULT 0,
    DPC_HBV text,
    DPD_HBV_DATE timestamp,
    DPC_HCV text,
    DPD_HCV_DATE timestamp,
    DPC_HIV text,
    DPD_HIV_DATE timestamp,
    DPC_HBSAB text,
    DPD_HBSAB_DATE timestamp,
    DVC_PATIENTSTATUS text,
    PRC_REMARK text
);

CREATE TABLE DIALYSIS_TYPE (
    DTC_CODE text,
    DTC_DESCRIPTION text
);

CREATE TABLE COMMORBIDITY (
    CBC_CODE text,
    CBC_DESCRIPTION text
);

CREATE TABLE PATIENT_COMMORBIDITY (
    PT_NO text,
    CBC_CODE text
);

CREATE TABLE IP_CONSULT (
    OPN_KEY bigint PRIMARY KEY,
    PT_NO text,
    IP_NO text,
    DO_CODE text DEFAULT '',
    VisitDate timestamp,
    IPOthrDiagnosis text DEFAULT '',
    IPOthrAdvice text DEFAULT '',
    IPOthrInvestigation text DEFAULT ''
);

CREATE TABLE ADMISSION (
    IP_NO text PRIMARY KEY,
    PT_NO text,
    AdmitDate timestamp,
    BedNo text,
    OUTLET_ID text
);

CREATE TABLE DYNAMIC_PAGE (
    IP_NO text,
    DPD_DATE timestamp,
    DPC_HTML text
);

CREATE TABLE EDN_SAVED (
    PT_NO text,
    IP_NO text,
    EDN_TYPE text,
    DO_CODE text,
    ICN_SLNO int,
    OPN_KEY bigint,
    EDC_REPKEY text,
    EDD_DATE timestamp,
    EDC_HTML text
);

CREATE TABLE ROUNDS (
    OPN_KEY bigint,
    PT_NO text,
    IP_NO text,
    DO_CODE text,
    IRC_NOTETYPE text,
    IRD_ROUNDSDATE timestamp,
    VSD_DATE timestamp,
    IRC_REMARKS text,
    IRC_PAIN text,
    IRC_SLEEP text,
    IRC_MOTION text,
    IRC_URINE text,
    IRC_DRAINAGE text,
    IRN_DRAINAGEVOL numeric DEFAULT 0,
    IRC_DRESSING text,
    IRC_DIET text,
    irn_painscore int DEFAULT 0,
    irc_nutrition text,
    irc_posted text,
    irc_desired text,
    IRC_CAREPLAN text
);

CREATE TABLE SURGERY_REQUEST (
    IP_NO text,
    PT_NO text,
    ReqNo text,
    SurgeryName text,
    SurgeryCode text,
    SurgeryType text,
    SurgeryTypeCode text,
    DoctorCode text,
    DoctorName text,
    Priority text,
    AnsType text,
    SurgeryDate timestamp,
    AnsTypeCode text,
    Remarks text,
    Saved text,
    Removed text,
    RQ_STATUS text,
    RequestStatus text,
    WoundLevel text,
    PaymentType text,
    SurgeryDuration text,
    SurgeryCptCode text,
    Assessmentstatus text,
    SRC_ASSESSTATUS text,
    SurgeryAliasName text,
    Reschedule text,
    Medical text,
    Surgical text,
    Obs text,
    AdmsnOthers text,
    AdmsnOthersDetails text,
    SRC_ACCOMODATIONTYPE text,
    Site text,
    Side text,
    SurgicalAssistant text,
    IsolationRoom text,
    PreAnaesthesiaApp text,
    BloodRequired text,
    NoofUnits text,
    Type text,
    BloodInvestigation text,
    SignificantMedical text,
    SS_CODE text
);

CREATE TABLE IP_MEDICINE_REQUEST (
    OPN_KEY bigint,
    IP_NO text,
    VON_SLNO bigint,
    REQDATE timestamp,
    DO_CODE text,
    US_CODE text,
    ITEMCODE text,
    GENERICNAME text,
    MEDICINENAME text,
    DOSAGE numeric,
    FREQUENCY text,
    ROUTE text,
    PERIOD int,
    PERIODTYPE text,
    PERIODTYPEDESC text,
    REMARKS text,
    MULTIPLEFREQ text,
    IMC_STATUS text DEFAULT 'Y',
    ADV_STATUS int DEFAULT 0,
    STATUS int DEFAULT 0
);

CREATE TABLE PRESC_APPROVAL (
    OPN_KEY bigint,
    DO_CODE text,
    EDT_DATE timestamp,
    NEWOREDIT_ITEM text,
    APPROVE text,
    DOSAGE numeric,
    GENERICNAME text,
    MEDICINENAME text,
    FREQUENCY text,
    ROUTE text,
    PERIOD text,
    REMARKS text,
    ADV_STATUS int DEFAULT 0
);

CREATE TABLE SPECIAL_CARE (
    IP_NO text,
    DO_CODE text,
    ScdDate timestamp,
    SccDesc text,
    SccRemark text
);

CREATE TABLE VERBAL_ORDER (
    VON_SLNO bigint PRIMARY KEY,
    IP_NO text,
    DO_CODE text,
    VOD_CALLDATE timestamp,
    CALLEDDOCTOR text,
    CALLEDNURSE text,
    DBLVERIFIED text DEFAULT 'N',
    DBLVERIFUSERNAME text,
    VOC_INSTRCTIONS text,
    VOC_APPROVED text DEFAULT 'N',
    APPR_DOCODE text,
    VOC_APPRREMARKS text
);

CREATE TABLE NURSE_STATION (
    OUTLET_ID text PRIMARY KEY,
    VERBALORDEREYEWITNESS boolean DEFAULT false
);

CREATE TABLE IP_VITALS (
    IP_NO text,
    VTD_DATE timestamp,
    SBP text,
    DBP text,
    Pulse text,
    Temperature text,
    Respiration text,
    VTN_WEIGHT numeric DEFAULT 0,
    VTN_HEIGHT numeric DEFAULT 0,
    SPO2 text,
    PCO2 text,
    CVP text,
    ETCO2 text,
    HCO3 text,
    PH text,
    FHS text,
    RBS text,
    VTN_HC text,
    VTN_APGAR text,
    VTN_ABDOMGIRTH text,
    BowelWash text
);

CREATE TABLE NURSING_NOTE (
    IP_NO text,
    NTD_DATE timestamp,
    NURSING_NOTE text,
    PLANOF_ACTION text,
    US_CODE text
);

CREATE TABLE PATIENT_FILE (
    PF_SLNO serial PRIMARY KEY,
    PT_NO text,
    IP_NO text,
    DO_CODE text,
    DOCUMENT_DATE date,
    DESCRIPTION text,
    FILE_NAME text,
    FILE_TYPE text,
    FILE_SIZE text,
    US_CODE text,
    FTP_FILE_NAME text
);

CREATE TABLE LAB_RESULT (
    PT_NO text,
    BMC_SLNO bigint,
    BMC_CNT int,
    PG_CODE text,
    PGC_DESC text,
    TESTGROUPDESC text,
    PD_CODE text,
    TSC_PDCODESUB text,
    PDC_REPTYPE text,
    PDC_PRINT text,
    BMD_DATE timestamp,
    TSC_RESULT text,
    TSN_RESULT numeric,
    TSC_NORMAL text,
    TSN_FROM_NORM numeric,
    TSN_TO_NORM numeric,
    TSC_UNITS text,
    TESTREMARKS text
);

CREATE TABLE LAB_NORMAL_VALUE (
    BMC_SLNO bigint,
    BMC_CNT int,
    PDC_REPTYPE text,
    IMM_NORMVAL_DESC text,
    IMM_NORMVAL_from numeric DEFAULT 0,
    IMM_NORMVAL_to numeric DEFAULT 0
);

CREATE TABLE LAB_HISTOPATHOLOGY (
    BMC_SLNO bigint,
    BMC_CNT int,
    TSC_MAIN_PDCODESUB text,
    HPC_SPECIMEN text,
    HPD_RECVD text,
    HPD_REPORTON text,
    HPC_SITETAKEN text,
    HPC_CLINICAL text,
    HPC_DIAGNOSIS text,
    HPC_HISTORY text,
    HPC_MICROSCOPIC text,
    HDC_COMMENT text
);

CREATE TABLE LAB_MICROBIOLOGY (
    BMC_SLNO bigint,
    BMC_CNT int,
    MIC_DESC text,
    SMC_DESC text,
    ORC_DESC1 text,
    ORC_DESC2 text,
    ORC_DESC3 text,
    ORC_DESC4 text,
    GRC_DESC1 text,
    GRC_DESC2 text,
    GRC_DESC3 text,
    GRC_DESC4 text,
    ANC_DESC text,
    MRC_SEN1 text,
    MRC_SEN2 text,
    MRC_SEN3 text,
    MRC_SEN4 text,
    ANC_MINIMUM text,
    MRC_ANTITAKEN text,
    DOZE text,
    DURATION text,
    MRC_OPINION text
);

CREATE TABLE LAB_GTT (
    BMC_SLNO bigint,
    BMC_CNT int,
    BMD_COLL timestamp,
    gtc_desc text,
    GTC_FAST text,
    GTC_UNIT text,
    GTC_NORMAL text,
    GTC_URINE text,
    gtc_urunit text
);

CREATE TABLE LAB_DIFFCOUNT (
    BMC_SLNO bigint,
    BMC_CNT int,
    dcc_neutro text,
    dcc_lymph text,
    dcc_eosin text,
    dcc_mono text,
    dcc_baso text,
    dcc_blast text,
    dcc_pmyelo text,
    dcc_myelo text,
    dcc_mmyelo text,
    dcc_others text
);

CREATE TABLE LAB_FREEFORM (
    BMC_SLNO bigint,
    BMC_CNT int,
    FREEFORMRESULT text
);

CREATE TABLE LAB_FORMATTED (
    BMC_SLNO bigint,
    BMC_CNT int,
    tsc_resultinfile text,
    tsc_resultfilename text,
    tsc_resultfilePATH text,
    InHtmlData text,
    Scandata text
);

CREATE TABLE LAB_STOOL (
    BMC_SLNO bigint,
    BMC_CNT int,
    SRC_PUS text,
    SRC_RBC text,
    SRC_OVA text,
    SRC_CYST text,
    SRC_TRUPO text,
    SRC_OTHERS text,
    SRC_OCCULT text
);

CREATE TABLE LAB_SEMEN (
    BMC_SLNO bigint,
    BMC_CNT int,
    COLOUR text,
    VOLUME text,
    REACTION text,
    ODOUR text,
    LIQUIFICATION text,
    VISCOSITY text,
    ACT_MOTLE_FIRST text,
    ACT_MOTLE_SECOND text,
    SLUG_MOTLE_FIRST text,
    SLUG_MOTLE_SECOND text,
    NON_MOTLE_FIRST text,
    NON_MOTLE_SECOND text,
    NORMAL_FORMS text,
    ABNORMAL_FORMS text,
    GIANT_HEAD text,
    MICRO_HEAD text,
    DOUBLE_HEAD text,
    LONG_NECK text,
    LONG_BIFID_TAIL text,
    PUS_CELLS text,
    PUC_CELLS_UNIT text,
    PUC_CELLS_NORMAL text,
    RBCS text,
    RBCS_UNIT text,
    RBCS_NORMAL text,
    PARASITES text,
    PARASITES_UNIT text,
    PARASITES_NORMAL text,
    EPITH_CELLS text,
    EPITH_CELLS_UNIT text,
    EPITH_CELLS_NORMAL text,
    IMMATURE_CELLS text,
    APPROX_SPERM text,
    APRX_SPERM_UNIT text,
    APRX_SPERM_NORMAL text,
    ABS_SPERM_COUNT text,
    ABS_SPERM_UNIT text,
    ABS_SPERM_NORMAL text,
    FRUCT_ESTIMATION text,
    FRUCT_ESTIMATION_NORMAL text
);

CREATE TABLE LAB_URINE_MICRO (
    BMC_SLNO bigint,
    BMC_CNT int,
    URC_PUS text,
    URC_RBC text,
    URC_EPITH text,
    URC_CRYSTAL text,
    URC_CAST text,
    URC_PARASITE text,
    remarks text
);

CREATE TABLE RADIOLOGY_RESULT (
    PT_NO text,
    RRD_DATE timestamp,
    RRC_PROCEDURE text,
    RRC_REPORT text
);


-- The settings row the page reads; the FTP server is the start script's, on this machine.
INSERT INTO HOSPITAL_SETTINGS VALUES ('C', 'ftp://127.0.0.1:2121', 'emr', 'emr', '', '');
