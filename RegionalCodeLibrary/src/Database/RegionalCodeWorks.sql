-- The working database that UpdateDatabase writes to (Constant.CONNECTIONSTRING), with the procedure
-- Program.增添记录 (Constant.PROCEDURE_ADDRECORD) that adds one record.
CREATE DATABASE RegionalCodeWorks;
GO
USE RegionalCodeWorks;
GO
CREATE SCHEMA Program;
GO
CREATE TABLE Program.区划码记录
(
    区划码 NCHAR(6) NOT NULL,
    名称 NVARCHAR(100) NOT NULL,
    起始日期 NCHAR(8) NOT NULL
);
GO
CREATE PROCEDURE Program.增添记录
    @区划码 NCHAR(6),
    @名称 NVARCHAR(100),
    @起始日期 NCHAR(8)
AS
    INSERT INTO Program.区划码记录 (区划码, 名称, 起始日期) VALUES (@区划码, @名称, @起始日期);
GO
