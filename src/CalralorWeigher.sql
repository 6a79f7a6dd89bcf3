-- Database CalralorWeigher: the tables and procedures that Logger.vb reads and writes.
create table smarttest (
    SmartTestID int identity(1,1) primary key,
    MachineName nvarchar(50),
    WaktuTesting datetime,
    RTC datetime
)
GO
create table _smarttest_data (
    MachineName nvarchar(50),
    WaktuTesting datetime,
    SampleNo int,
    Weight decimal(18,3),
    Thickness decimal(18,3),
    Diameter decimal(18,3),
    Hardness decimal(18,3),
    RTC datetime
)
GO
create table SmartTestDone (
    SmartTestID int
)
GO
create table wht (
    MachineName nvarchar(50),
    RTC datetime,
    Batch nvarchar(100),
    Deskripsi nvarchar(100),
    Number int,
    HRD nvarchar(50),
    Value decimal(18,3),
    Counter int,
    RSO nvarchar(50),
    DateString nvarchar(50),
    TimeString nvarchar(50)
)
GO
create table historymettler (
    historymettlerID int identity(1,1) primary key,
    MachineName nvarchar(50),
    WaktuInput datetime,
    RTC datetime,
    BalanceType nvarchar(50),
    SNR nvarchar(50),
    MinVal decimal(18,4),
    MaxVal decimal(18,4),
    XVal decimal(18,4),
    SDev decimal(18,4),
    SRel decimal(18,4),
    DiffVal decimal(18,4),
    SumVal decimal(18,4)
)
GO
create table historymettlerdetail (
    historymettlerID int,
    Number int,
    Weight decimal(18,4)
)
GO
create table ptb (
    PTBID int identity(1,1) primary key,
    MachineName nvarchar(50),
    StartSampling datetime,
    RTC datetime,
    Tipe nvarchar(50),
    SN nvarchar(50),
    Mode nvarchar(50),
    Number int,
    Value decimal(18,3)
)
GO
create table boska (
    BoskaID int identity(1,1) primary key,
    DeviceType nvarchar(50),
    MachineName nvarchar(50),
    RTC datetime,
    SNR nvarchar(50),
    MethodName nvarchar(50),
    DryingProd nvarchar(50),
    DryingTemp nvarchar(50),
    SwitchOff nvarchar(50),
    StartWeight nvarchar(50),
    TotalTime nvarchar(50),
    DryWeight nvarchar(50),
    MoistureContent nvarchar(50),
    EndResult nvarchar(50),
    MeasurementEnd datetime
)
GO
create table disitest (
    DisitestID int identity(1,1) primary key,
    BatchNo int,
    MachineName nvarchar(50),
    RTC datetime,
    Max decimal(18,2)
)
GO
create table mettlerlost (
    MettlerLostID int identity(1,1) primary key,
    MachineName nvarchar(50),
    RTC datetime,
    Temp nvarchar(50),
    Mode nvarchar(50),
    InitWeight decimal(18,3),
    Result decimal(18,2)
)
GO
create table HistoryErweka (
    HistoryErwekaID int identity(1,1) primary key,
    MachineName nvarchar(50),
    RTC datetime,
    Tebal decimal(18,2),
    Diameter decimal(18,2),
    Kekerasan decimal(18,2),
    WaktuFinish datetime
)
GO
-- One weight-table row of a Smarttest printout; the first row of a printout opens its test.
create procedure _smarttest_insert @machinename nvarchar(50), @sampleno int, @weight decimal(18,3), @thickness decimal(18,3), @waktu datetime
as
insert into smarttest (MachineName, WaktuTesting, RTC) select @machinename, @waktu, getdate()
    where not exists (select 1 from smarttest where MachineName = @machinename and WaktuTesting = @waktu)
insert into _smarttest_data (MachineName, WaktuTesting, SampleNo, Weight, Thickness, RTC)
    select @machinename, @waktu, @sampleno, @weight, @thickness, getdate()
GO
-- One diameter-table row of the same printout.
create procedure _smarttest_update @machinename nvarchar(50), @sampleno int, @diameter decimal(18,3), @hardness decimal(18,3), @waktu datetime
as
update _smarttest_data set Diameter = @diameter, Hardness = @hardness
    where MachineName = @machinename and WaktuTesting = @waktu and SampleNo = @sampleno
GO
