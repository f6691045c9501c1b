-- The tables of PLCAP's SQL Server database (PLCAP.ini [PLC] ConnectionString).
CREATE TABLE IO_DB (ID int IDENTITY(1,1) PRIMARY KEY, Addr float, Type nvarchar(10),
    R_CN nvarchar(100), R_EN nvarchar(100), E_CN nvarchar(100), E_EN nvarchar(100));
CREATE TABLE YieldLog (編號 int IDENTITY(1,1) PRIMARY KEY, 時間 datetime, 資料 nvarchar(1000));
CREATE TABLE tb_product (id int PRIMARY KEY, name nvarchar(100), img nvarchar(260), t1 datetime, t2 datetime);
CREATE TABLE User_DB (ID int PRIMARY KEY, U_Name nvarchar(50));
CREATE TABLE DJ (序號 int PRIMARY KEY, 真空 nvarchar(50));
