-- The uploads database (ConnectionStringUp, loaded into fenlaren_up): images uploaded through the
-- public site (BLL.PublicUploads / DAL.PublicUploadProvider). The uploading site writes the rows;
-- Status 0 waits for approval, 1 is approved.

CREATE TABLE PublicUpload (
  UploadID VARCHAR(150) NOT NULL PRIMARY KEY,
  UploadName VARCHAR(250) NOT NULL,
  CreateDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  Status TINYINT(1) NOT NULL DEFAULT 0,
  UploadBy VARCHAR(150) NOT NULL,
  AddedByIP VARCHAR(20)
) DEFAULT CHARSET=utf8mb4;

DELIMITER //

-- The first TotalRecord uploads with this status, oldest first when OrderBy is 'ASC', else newest first.
CREATE PROCEDURE GetUpload(IN Status INT, IN TotalRecord INT, IN OrderBy VARCHAR(4))
BEGIN
  SELECT p.UploadID, p.UploadName, p.CreateDate, p.Status, p.UploadBy, p.AddedByIP
  FROM PublicUpload p
  WHERE p.Status = Status
  ORDER BY CASE WHEN OrderBy = 'ASC' THEN p.CreateDate END ASC,
           CASE WHEN OrderBy = 'ASC' THEN NULL ELSE p.CreateDate END DESC
  LIMIT TotalRecord;
END //

-- Approves the upload.
CREATE PROCEDURE UpdateUpload(IN UploadID VARCHAR(150))
BEGIN
  UPDATE PublicUpload p SET p.Status = 1 WHERE p.UploadID = UploadID;
END //

CREATE PROCEDURE DeleteUpload(IN UploadID VARCHAR(150))
BEGIN
  DELETE p FROM PublicUpload p WHERE p.UploadID = UploadID;
END //

CREATE PROCEDURE GetByID(IN UploadID VARCHAR(150))
BEGIN
  SELECT p.UploadID, p.UploadName, p.CreateDate, p.Status, p.UploadBy, p.AddedByIP
  FROM PublicUpload p WHERE p.UploadID = UploadID;
END //

DELIMITER ;
