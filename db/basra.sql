-- BasRA schema for MariaDB. Load it into any database: mysql <db> < db/basra.sql
-- It also creates depdb, where each database's BasRA OU instances are listed.
CREATE DATABASE IF NOT EXISTS depdb;
CREATE TABLE IF NOT EXISTS depdb.fw_admin_RmSdepUnit (
  OUInstId INT NOT NULL,
  componentname VARCHAR(40) NOT NULL,
  DBNAME VARCHAR(64) NOT NULL
);

-- The reports that can be requested: the procedure that fills each, its book group and order.
CREATE TABLE Basra_Report_Master (
  ReportName VARCHAR(100) NOT NULL PRIMARY KEY,
  SpName VARCHAR(100) NOT NULL,
  ReportGroup VARCHAR(60) NOT NULL,
  RptOrder INT NOT NULL
);

-- Report requests: Status 'P' pending, 'G' generated, with the generated file names.
CREATE TABLE Basra_Report_Request (
  OuInstance INT NOT NULL,
  FleetName VARCHAR(60) NOT NULL,
  Report_Year VARCHAR(4) NOT NULL,
  Report_Month_Int INT NOT NULL,
  Report_Month_Char VARCHAR(3) NOT NULL,
  ReportName VARCHAR(100) NOT NULL REFERENCES Basra_Report_Master (ReportName),
  Generated_User VARCHAR(60) NOT NULL,
  Status CHAR(1) NOT NULL DEFAULT 'P',
  GenReportName VARCHAR(255),
  DocName VARCHAR(255),
  MacroReturn VARCHAR(4000)
);

CREATE VIEW BASRA_REPORTNAME_VW AS
SELECT r.OuInstance AS OUINSTANCE, r.FleetName AS FLEETNAME, r.Report_Year AS REPORT_YEAR,
       r.Report_Month_Int AS REPORT_MONTH_INT, r.Report_Month_Char AS REPORT_MONTH_CHAR,
       m.SpName AS SP_NAME, m.ReportName AS REPORT_NAME, r.Generated_User AS GENERATED_USER
FROM Basra_Report_Request r JOIN Basra_Report_Master m ON m.ReportName = r.ReportName
WHERE r.Status = 'P';

CREATE VIEW BASRA_Generated_ReportList_VW AS
SELECT r.OuInstance AS Ouinstance, r.FleetName AS FleetId, m.RptOrder, r.GenReportName, m.ReportGroup,
       CONCAT(r.Report_Year, '_', r.Report_Month_Char) AS YearMonth, m.ReportName
FROM Basra_Report_Request r JOIN Basra_Report_Master m ON m.ReportName = r.ReportName
WHERE r.Status = 'G';

-- The version handed to a report template's FinalMacro; 1 where a report has no row.
CREATE TABLE BasRa_ExeclRpt_Version (
  ERV_ReportName VARCHAR(100) NOT NULL PRIMARY KEY,
  ERV_VersionNo VARCHAR(20) NOT NULL
);

-- Analysis options. RptBookGen: 0 makes one book per report group and month, any other value one
-- per fleet and month. Each OU instance needs its value in basra_set_option_dtl, status 'D'.
CREATE TABLE basra_set_option_param_values (
  SetOpt_Metadata_type VARCHAR(20) NOT NULL,
  SetOpt_paramcode VARCHAR(40) NOT NULL,
  SetOpt_OptKeyCode VARCHAR(40) NOT NULL PRIMARY KEY
);
INSERT INTO basra_set_option_param_values VALUES ('AnaOpt', 'RptBookGen', 'RPTBOOKGEN');

CREATE TABLE basra_set_option_dtl (
  setoptdtl_ouinstance INT NOT NULL,
  SetOptdtl_OptKeyCode VARCHAR(40) NOT NULL REFERENCES basra_set_option_param_values (SetOpt_OptKeyCode),
  setoptdtl_value VARCHAR(40) NOT NULL,
  setoptdtl_status CHAR(1) NOT NULL DEFAULT 'D'
);

-- The books made, with '%' for the grouping not used.
CREATE TABLE Basra_Rel_Consolidation (
  OuInstance INT NOT NULL,
  FleetId VARCHAR(60) NOT NULL,
  ReportGroup VARCHAR(60) NOT NULL,
  YearMonth VARCHAR(10) NOT NULL,
  FileName VARCHAR(255) NOT NULL
);

DELIMITER //

-- Marks a request generated; ReportName1 is <Year>_<MonthChar>_<Fleet>_<Report name>.
CREATE PROCEDURE Basra_rel_reports_update_sp (p_OuInstance INT, p_User VARCHAR(60), p_LangId INT,
  p_Service VARCHAR(60), p_Fleet VARCHAR(60), p_MonthChar VARCHAR(3), p_Year VARCHAR(4),
  p_ReportName VARCHAR(255), p_ReportName1 VARCHAR(255), p_ErrorReturn VARCHAR(4000))
BEGIN
  UPDATE Basra_Report_Request
  SET Status = 'G', GenReportName = p_ReportName, DocName = p_ReportName1, MacroReturn = p_ErrorReturn
  WHERE OuInstance = p_OuInstance AND Status = 'P' AND FleetName = p_Fleet AND Report_Year = p_Year
    AND Report_Month_Char = p_MonthChar
    AND CONCAT(Report_Year, '_', Report_Month_Char, '_', FleetName, '_', ReportName) = p_ReportName1;
END//

CREATE PROCEDURE Basra_Rel_Con_Update_Sp (p_OuInstance INT, p_LangId INT, p_Fleet VARCHAR(60),
  p_ReportGroup VARCHAR(60), p_YearMonth VARCHAR(10), p_FileName VARCHAR(255))
BEGIN
  INSERT INTO Basra_Rel_Consolidation VALUES (p_OuInstance, p_Fleet, p_ReportGroup, p_YearMonth, p_FileName);
END//

-- The reports of one book, in the book's order: of the report group with option '0', else of the fleet.
CREATE PROCEDURE BASRA_ReportIndx_Sp (p_LangId INT, p_OuInstance INT, p_Option VARCHAR(40),
  p_Fleet VARCHAR(60), p_ReportGroup VARCHAR(60), p_YearMonth VARCHAR(10))
BEGIN
  SELECT RptOrder, ReportName, FleetId FROM BASRA_Generated_ReportList_VW
  WHERE Ouinstance = p_OuInstance AND YearMonth = p_YearMonth
    AND IF(p_Option = '0', ReportGroup = p_ReportGroup, FleetId = p_Fleet)
  ORDER BY FleetId, RptOrder;
END//

DELIMITER ;
