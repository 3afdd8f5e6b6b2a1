-- Admin accounts (BLL.AdminClass / DAL.AdminProvider) and the site's users (BLL.Users / DAL.UserProvider).

CREATE TABLE tbl_Admin (
  UserID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  UserName VARCHAR(100) NOT NULL,
  Password VARCHAR(450) NOT NULL, -- FormsAuthentication MD5 hash, made by the caller
  Email VARCHAR(50) NOT NULL,
  Permission INT NOT NULL DEFAULT 0,
  Status INT NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

-- The site's users; articles' and pages' authors point at ID.
CREATE TABLE Melnovel_tblUser (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  UserName VARCHAR(50),
  Password VARCHAR(150), -- stored as given by the caller
  Email VARCHAR(150),
  CreateDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  SiteID INT
) DEFAULT CHARSET=utf8mb4;

DELIMITER //

CREATE PROCEDURE tbl_Admin_Create(IN UserName VARCHAR(100), IN Password VARCHAR(450), IN Email VARCHAR(50),
                                  IN Permission INT, IN Status INT)
BEGIN
  INSERT INTO tbl_Admin (UserName, Password, Email, Permission, Status)
  VALUES (UserName, Password, Email, Permission, Status);
END //

CREATE PROCEDURE tbl_Admin_Delete(IN UserID INT)
BEGIN
  DELETE a FROM tbl_Admin a WHERE a.UserID = UserID;
END //

CREATE PROCEDURE tbl_Admin_Update(IN UserID INT, IN UserName VARCHAR(100), IN Email VARCHAR(50),
                                  IN Permission INT, IN Status INT)
BEGIN
  UPDATE tbl_Admin a
  SET a.UserName = UserName, a.Email = Email, a.Permission = Permission, a.Status = Status
  WHERE a.UserID = UserID;
END //

CREATE PROCEDURE tbl_Admin_Select(IN UserID INT)
BEGIN
  SELECT a.UserID, a.UserName, a.Email, a.Permission, a.Status
  FROM tbl_Admin a WHERE a.UserID = UserID;
END //

CREATE PROCEDURE tbl_Admin_Login(IN UserName VARCHAR(100), IN Password VARCHAR(450))
BEGIN
  SELECT a.UserID, a.UserName, a.Email, a.Permission, a.Status
  FROM tbl_Admin a WHERE a.UserName = UserName AND a.Password = Password;
END //

CREATE PROCEDURE tbl_Admin_GetAll(IN Status INT, IN Permission INT)
BEGIN
  SELECT a.UserID, a.UserName, a.Email, a.Permission, a.Status
  FROM tbl_Admin a WHERE a.Status = Status AND a.Permission = Permission
  ORDER BY a.UserName;
END //

-- ReturnValue 1 when the account with this ID and e-mail got the new password, else 0.
CREATE PROCEDURE tbl_Admin_ResetPassword(IN NewPassword VARCHAR(450), IN UserID INT, IN Email VARCHAR(50))
BEGIN
  UPDATE tbl_Admin a SET a.Password = NewPassword WHERE a.UserID = UserID AND a.Email = Email;
  SELECT ROW_COUNT() AS ReturnValue;
END //

CREATE PROCEDURE tbl_Admin_CheckEmail(IN Email VARCHAR(50))
BEGIN
  SELECT CASE WHEN EXISTS (SELECT 1 FROM tbl_Admin a WHERE a.Email = Email)
              THEN 'Exists' ELSE 'NotExists' END AS Avaiable;
END //

CREATE PROCEDURE tbl_Admin_GetUserByEmail(IN Email VARCHAR(50))
BEGIN
  SELECT a.UserID, a.UserName, a.Email, a.Permission, a.Status
  FROM tbl_Admin a WHERE a.Email = Email;
END //

CREATE PROCEDURE tbl_Admin_Exits(IN UserName VARCHAR(100))
BEGIN
  SELECT CASE WHEN EXISTS (SELECT 1 FROM tbl_Admin a WHERE a.UserName = UserName)
              THEN 'Exists' ELSE 'NotExists' END AS Avaiable;
END //

CREATE PROCEDURE Melnovel_Users_ResetPassword(IN Password VARCHAR(150), IN ID INT, IN SiteID INT)
BEGIN
  UPDATE Melnovel_tblUser u SET u.Password = Password WHERE u.ID = ID AND u.SiteID = SiteID;
END //

CREATE PROCEDURE Melnovel_Users_UserLogin(IN UserName VARCHAR(50), IN Password VARCHAR(150), IN SiteID INT)
BEGIN
  SELECT u.ID, u.UserName, u.Email
  FROM Melnovel_tblUser u
  WHERE u.UserName = UserName AND u.Password = Password AND u.SiteID = SiteID;
END //

DELIMITER ;
