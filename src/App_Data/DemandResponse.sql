CREATE TABLE tbMeters (
    MAC nvarchar(50),
    IsDR_Enrolled bit,
    DR_EngagementRelay1Setting bit,
    DR_EngagementRelay2Setting bit
);

CREATE TABLE tbDREvents (
    Zone_ID nvarchar(50),
    DR_Start_DateTime datetime,
    DR_End_DateTime datetime,
    ComeBackTime int,
    ReportingTimeOut int,
    ModuleEngagement int
);
