-- The database smsr that MyWebService.asmx.vb reads and writes, and its user android.
CREATE DATABASE IF NOT EXISTS smsr CHARACTER SET utf8mb4;
CREATE USER IF NOT EXISTS 'android'@'%' IDENTIFIED BY 'YOUR_DB_PASSWORD';
GRANT ALL PRIVILEGES ON smsr.* TO 'android'@'%';
USE smsr;
CREATE TABLE IF NOT EXISTS periorityregisteration (
    PeriorityId INT AUTO_INCREMENT PRIMARY KEY,
    UserID VARCHAR(100),
    Msg TEXT
) CHARACTER SET utf8mb4;
CREATE TABLE IF NOT EXISTS userrequest (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    User VARCHAR(100),
    Mobile VARCHAR(50),
    Network VARCHAR(50),
    PeriorityId INT,
    Status VARCHAR(20),
    SendFromMobile VARCHAR(50)
) CHARACTER SET utf8mb4;
CREATE TABLE IF NOT EXISTS onlinemobiles (
    Mobile VARCHAR(50),
    Day INT,
    Month INT,
    Year INT,
    Hour INT,
    Minute INT,
    Second INT
) CHARACTER SET utf8mb4;
CREATE TABLE IF NOT EXISTS credit (
    ID INT AUTO_INCREMENT PRIMARY KEY,
    user_uid VARCHAR(100),
    credit INT
) CHARACTER SET utf8mb4;
