-- The workgroup database of the XMLFlow web service: the tables and columns that FlowEngine's SQL
-- names. Dates are day numbers (OLE Automation dates), declared OADATE.
CREATE TABLE Jobs (JobNo INTEGER PRIMARY KEY AUTOINCREMENT, JobTypeID INTEGER, PremiseID TEXT, ImportDefNo INTEGER, ProjectNumber INTEGER, ActivityCode TEXT, ReqDate OADATE, AssignedTo TEXT, AssignedDate OADATE, JobStatus TEXT, Doneby TEXT, StartDate OADATE, CompleteDate OADATE, MobileGPS TEXT, SyncFlag INTEGER, NextJobNo INTEGER, PrevJobNo INTEGER, JobInfo TEXT, latitude DOUBLE, longitude DOUBLE, Stand TEXT, UnitNo TEXT, Building TEXT, StreetNo TEXT, Street TEXT, Suburb TEXT, AccountNo TEXT, ClientName TEXT);
CREATE TABLE JobTypes (JobTypeID INTEGER PRIMARY KEY, JobType TEXT);
CREATE TABLE JobTemplates (JobTypeID INTEGER, HeaderID INTEGER, InfoHeader TEXT, PageNo INTEGER, RankNo INTEGER, InputboxType TEXT, PRIMARY KEY (JobTypeID, HeaderID));
CREATE TABLE Persons (UserName TEXT PRIMARY KEY, Name TEXT);
CREATE TABLE PersonJobTypes (UserName TEXT, JobTypeID INTEGER, ZoneID INTEGER, RankNo INTEGER);
CREATE TABLE PersonHolidays (Username TEXT, DateNumber INTEGER);
CREATE TABLE ZonePoints (ZoneID INTEGER, PointNo INTEGER, Longitude DOUBLE, Latitude DOUBLE, PRIMARY KEY (ZoneID, PointNo));
CREATE TABLE DataDestinations (DataDestNo INTEGER PRIMARY KEY, DataDestName TEXT, DataDestTypeID INTEGER, Filepath TEXT, Servername TEXT, Databasename TEXT, Username TEXT, Password TEXT);
CREATE TABLE ImportDefs (ImportDefNo INTEGER PRIMARY KEY, ImportName TEXT, DataDestNo INTEGER, Query TEXT, Frequency INTEGER);
CREATE TABLE ImportDefFields (ImportDefNo INTEGER, FieldNo INTEGER, JobsFieldName TEXT, SetColNo INTEGER, Formula TEXT, PRIMARY KEY (ImportDefNo, FieldNo));
CREATE TABLE FunctionNames (FunctionName TEXT PRIMARY KEY, SQLstring TEXT, DataDestNo INTEGER);
CREATE TABLE ExportRules (ExportRuleNo INTEGER PRIMARY KEY, JobTypeID INTEGER, FunctionName TEXT, ParameterList TEXT, HeaderID INTEGER, InfoValue TEXT, Method TEXT);
CREATE TABLE Brules (RuleNo INTEGER PRIMARY KEY, FromJobTypeID INTEGER, ToJobTypeID INTEGER, HeaderID INTEGER, InfoValue TEXT, Method TEXT, DelayDays INTEGER);
CREATE TABLE Projects (ProjectNumber INTEGER PRIMARY KEY, IsComplete INTEGER DEFAULT 0, PlannedStartDate OADATE, LinkField1 TEXT, LinkField2 TEXT, LinkField3 TEXT);
CREATE TABLE ProjectActivities (ProjectNumber INTEGER, ActivityCode TEXT, Status INTEGER DEFAULT 0, PRIMARY KEY (ProjectNumber, ActivityCode));
CREATE TABLE ActivityPrerequisites (ActivityCode TEXT, MilestoneCode TEXT);
CREATE TABLE ActivityNames (ActivityCode TEXT PRIMARY KEY, ImportDefNo INTEGER);
