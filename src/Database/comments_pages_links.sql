-- Comments (BLL.Comments / DAL.CommentProvider), pages (BLL.Pages / DAL.PageProvider), links and
-- link categories (BLL.Link, BLL.LinkCat / DAL.LinkProvider, DAL.LinkCatProvider).

-- A comment belongs to an article (ArticleID) or to a page (PageID; ArticleID is then 0).
CREATE TABLE Comment (
  CommentsID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  ArticleID INT,
  PageID VARCHAR(30),
  AddedBy VARCHAR(50),
  AddedByEmail VARCHAR(150),
  AddedByIP VARCHAR(20),
  AddedByURL VARCHAR(550),
  Body VARCHAR(4000),
  Status INT NOT NULL DEFAULT 1, -- 1 shown, 0 hidden by moderation (ConvertBoolToInt)
  IsAdmin INT NOT NULL DEFAULT 0,
  CreatedDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  SiteID INT,
  KEY (ArticleID),
  KEY (PageID)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE Page (
  PageID VARCHAR(30) NOT NULL PRIMARY KEY,
  PageTitle VARCHAR(550),
  PageTitleNone VARCHAR(550),
  Status INT NOT NULL DEFAULT 0, -- read with ConvertIntToBool: 1 published
  CommentsEnabled TINYINT(1) NOT NULL DEFAULT 0, -- read with Boolean.Parse
  ViewCount INT NOT NULL DEFAULT 0,
  CreatedDate DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  ReleaseDate DATETIME,
  PagePath VARCHAR(600),
  PostBy INT, -- Melnovel_tblUser.ID
  PostVisible INT,
  PagePassword VARCHAR(150),
  SiteID INT
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE Link (
  LinkID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  LinkName VARCHAR(50),
  LinkAddress VARCHAR(550),
  LinkDesc VARCHAR(450),
  TargetType INT NOT NULL DEFAULT 0,
  IsPrivate TINYINT(1) NOT NULL DEFAULT 0, -- compared with "False" by Link.GetByCat
  SiteID INT
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE LinkCategory (
  CatID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  CatName VARCHAR(50),
  Description VARCHAR(450),
  SiteID INT
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE TempLinkCat (
  CatID INT,
  LinkID INT,
  KEY (CatID),
  KEY (LinkID)
) DEFAULT CHARSET=utf8mb4;

DELIMITER //

-- ---------------------------------------------------------------- Comments

CREATE PROCEDURE Melnovel_Comments_Create(IN AddedBy VARCHAR(50), IN AddedByEmail VARCHAR(150),
    IN AddedByIP VARCHAR(20), IN Body VARCHAR(4000), IN ArticleId INT, IN AddedByURL VARCHAR(550),
    IN PageID VARCHAR(30), IN SiteID INT, IN IsAdmin INT)
BEGIN
  INSERT INTO Comment (AddedBy, AddedByEmail, AddedByIP, Body, ArticleID, AddedByURL, PageID, SiteID, IsAdmin,
                       Status, CreatedDate)
  VALUES (AddedBy, AddedByEmail, AddedByIP, Body, ArticleId, AddedByURL, PageID, SiteID, IFNULL(IsAdmin, 0),
          1, NOW());
END //

CREATE PROCEDURE Melnovel_Comments_Update(IN AddedBy VARCHAR(50), IN AddedByEmail VARCHAR(150),
    IN Body VARCHAR(4000), IN AddedByURL VARCHAR(550), IN CommentsID INT, IN Status INT, IN SiteID INT)
BEGIN
  UPDATE Comment c
  SET c.AddedBy = AddedBy, c.AddedByEmail = AddedByEmail, c.Body = Body, c.AddedByURL = AddedByURL,
      c.Status = Status
  WHERE c.CommentsID = CommentsID AND c.SiteID = SiteID;
END //

CREATE PROCEDURE Melnovel_Comments_Delete(IN CommentsID INT, IN SiteID INT)
BEGIN
  DELETE c FROM Comment c WHERE c.CommentsID = CommentsID AND c.SiteID = SiteID;
END //

CREATE PROCEDURE Melnovel_Comments_DeleteByArticle(IN ArticleID INT)
BEGIN
  DELETE c FROM Comment c WHERE c.ArticleID = ArticleID;
END //

-- DeleteByPage sends the page key under the name @ArticleID.
CREATE PROCEDURE Melnovel_Comments_DeleteByPage(IN ArticleID VARCHAR(30))
BEGIN
  DELETE c FROM Comment c WHERE c.PageID = ArticleID;
END //

CREATE PROCEDURE Melnovel_Comments_UpdateStatus(IN Status INT, IN CommentsID INT, IN SiteID INT)
BEGIN
  UPDATE Comment c SET c.Status = Status WHERE c.CommentsID = CommentsID AND c.SiteID = SiteID;
END //

CREATE PROCEDURE Melnovel_Comments_GetByID(IN CommentsID INT, IN SiteID INT)
BEGIN
  SELECT c.CommentsID, c.ArticleID, c.PageID, c.AddedBy, c.AddedByEmail, c.AddedByIP, c.AddedByURL, c.Body,
         c.Status, c.IsAdmin, c.CreatedDate AS AddedDate
  FROM Comment c WHERE c.CommentsID = CommentsID AND c.SiteID = SiteID;
END //

-- The article's shown comments, oldest first (WriteAricleComment numbers them in this order).
CREATE PROCEDURE Melnovel_Comments_GetByArticleID(IN ArticleId INT)
BEGIN
  SELECT c.CommentsID, a.ArticlesID, c.AddedBy, c.AddedByEmail, c.AddedByURL, c.Body, c.CreatedDate AS AddedDate,
         a.Title, a.ArticlePath
  FROM Comment c JOIN Article a ON a.ArticlesID = c.ArticleID
  WHERE c.ArticleID = ArticleId AND c.Status = 1
  ORDER BY c.CreatedDate, c.CommentsID;
END //

CREATE PROCEDURE Melnovel_Comments_GetByPageID(IN PageID VARCHAR(30))
BEGIN
  SELECT c.CommentsID, p.PageID, c.AddedBy, c.AddedByEmail, c.AddedByURL, c.Body, c.CreatedDate AS AddedDate,
         p.PageTitle, p.PagePath
  FROM Comment c JOIN Page p ON p.PageID = c.PageID
  WHERE c.PageID = PageID AND c.Status = 1
  ORDER BY c.CreatedDate, c.CommentsID;
END //

-- All article comments of the site, newest first, for moderation.
CREATE PROCEDURE Melnovel_Comments_GetAll(IN SiteID INT)
BEGIN
  SELECT c.CommentsID, c.ArticleID, c.AddedBy, c.AddedByEmail, c.AddedByIP, c.AddedByURL, c.Body, c.Status,
         c.IsAdmin, c.CreatedDate AS AddedDate, a.Title, a.ArticlePath
  FROM Comment c JOIN Article a ON a.ArticlesID = c.ArticleID
  WHERE c.SiteID = SiteID
  ORDER BY c.CreatedDate DESC, c.CommentsID DESC;
END //

-- All page comments of the site, newest first.
CREATE PROCEDURE Melnovel_Comments_GetAllPage(IN SiteID INT)
BEGIN
  SELECT c.CommentsID, c.PageID, c.AddedBy, c.AddedByEmail, c.AddedByIP, c.AddedByURL, c.Body, c.Status,
         c.IsAdmin, c.CreatedDate AS AddedDate, p.PageTitle, p.PagePath
  FROM Comment c JOIN Page p ON p.PageID = c.PageID
  WHERE c.SiteID = SiteID
  ORDER BY c.CreatedDate DESC, c.CommentsID DESC;
END //

-- KeyWord arrives wrapped in '%' by the caller; an empty keyword ('%%') matches every comment.
CREATE PROCEDURE Melnovel_Comments_Find(IN KeyWord VARCHAR(250), IN SiteID INT)
BEGIN
  SELECT c.CommentsID, c.ArticleID, c.PageID, c.AddedBy, c.AddedByEmail, c.AddedByIP, c.AddedByURL, c.Body,
         c.Status, c.IsAdmin, c.CreatedDate AS AddedDate, a.Title, a.ArticlePath, p.PageTitle, p.PagePath
  FROM Comment c
  LEFT JOIN Article a ON a.ArticlesID = c.ArticleID
  LEFT JOIN Page p ON p.PageID = c.PageID
  WHERE c.SiteID = SiteID AND (c.Body LIKE KeyWord OR c.AddedBy LIKE KeyWord)
  ORDER BY c.CreatedDate DESC, c.CommentsID DESC;
END //

-- ---------------------------------------------------------------- Pages

CREATE PROCEDURE Melnovel_Pages_Create(IN PageID VARCHAR(30), IN PageTitle VARCHAR(550),
    IN PageTitleNone VARCHAR(550), IN Status INT, IN CommentsEnabled INT, IN ReleaseDate DATETIME,
    IN PagePath VARCHAR(600), IN PostBy INT, IN PostVisible INT, IN PagePassword VARCHAR(150), IN SiteID INT)
BEGIN
  INSERT INTO Page (PageID, PageTitle, PageTitleNone, Status, CommentsEnabled, ReleaseDate, PagePath, PostBy,
                    PostVisible, PagePassword, SiteID, ViewCount, CreatedDate)
  VALUES (PageID, PageTitle, PageTitleNone, Status, CommentsEnabled, ReleaseDate, PagePath, PostBy,
          PostVisible, PagePassword, SiteID, 0, NOW());
END //

CREATE PROCEDURE Melnovel_Pages_Update(IN PageTitle VARCHAR(550), IN Status INT, IN CommentsEnabled INT,
    IN ReleaseDate DATETIME, IN PostVisible INT, IN PagePassword VARCHAR(150), IN PageID VARCHAR(30), IN SiteID INT)
BEGIN
  UPDATE Page p
  SET p.PageTitle = PageTitle, p.Status = Status, p.CommentsEnabled = CommentsEnabled,
      p.ReleaseDate = ReleaseDate, p.PostVisible = PostVisible, p.PagePassword = PagePassword
  WHERE p.PageID = PageID AND p.SiteID = SiteID;
END //

CREATE PROCEDURE Melnovel_Pages_Delete(IN PageID VARCHAR(30), IN SiteID INT)
BEGIN
  DELETE p FROM Page p WHERE p.PageID = PageID AND p.SiteID = SiteID;
END //

CREATE PROCEDURE Melnovel_Pages_UpdatePath(IN PagePath VARCHAR(600), IN PageID VARCHAR(30), IN SiteID INT)
BEGIN
  UPDATE Page p SET p.PagePath = PagePath WHERE p.PageID = PageID AND p.SiteID = SiteID;
END //

CREATE PROCEDURE Melnovel_Pages_GetAll(IN SiteID INT)
BEGIN
  SELECT p.PageID, p.PageTitle, p.PageTitleNone, p.Status, p.CommentsEnabled, p.ViewCount, p.CreatedDate,
         p.ReleaseDate, p.PagePath, p.PostBy, p.PostVisible, p.PagePassword, IFNULL(u.UserName, '') AS UserName,
         (SELECT COUNT(*) FROM Comment c WHERE c.PageID = p.PageID) AS TotalComment
  FROM Page p LEFT JOIN Melnovel_tblUser u ON u.ID = p.PostBy
  WHERE p.SiteID = SiteID
  ORDER BY p.ReleaseDate DESC, p.CreatedDate DESC;
END //

-- GetAfterIns sends only @PageID (the key), so a missing SiteID does not narrow the search.
CREATE PROCEDURE Melnovel_Pages_GetByEdit(IN PageID VARCHAR(30), IN SiteID INT)
BEGIN
  SELECT p.PageID, p.PageTitle, p.PageTitleNone, p.Status, p.CommentsEnabled, p.ViewCount, p.CreatedDate,
         p.ReleaseDate, p.PagePath, p.PostBy, p.PostVisible, p.PagePassword
  FROM Page p
  WHERE p.PageID = PageID AND (SiteID IS NULL OR p.SiteID = SiteID);
END //

CREATE PROCEDURE Melnovel_Pages_UpdateCount(IN PageID VARCHAR(30), IN SiteID INT)
BEGIN
  UPDATE Page p SET p.ViewCount = p.ViewCount + 1 WHERE p.PageID = PageID AND p.SiteID = SiteID;
END //

-- The ten newest published pages, for the pages box.
CREATE PROCEDURE Melnovel_Pages_GetTop10Last(IN SiteID INT)
BEGIN
  SELECT p.PageID, p.PageTitle, p.PagePath, p.ReleaseDate
  FROM Page p
  WHERE p.SiteID = SiteID AND p.Status = 1
  ORDER BY p.ReleaseDate DESC, p.CreatedDate DESC
  LIMIT 10;
END //

-- ---------------------------------------------------------------- Links

CREATE PROCEDURE Melnovel_Link_Create(IN LinkName VARCHAR(50), IN LinkAddress VARCHAR(550),
    IN LinkDesc VARCHAR(450), IN TargetType INT, IN IsPrivate INT, IN SiteID INT)
BEGIN
  INSERT INTO Link (LinkName, LinkAddress, LinkDesc, TargetType, IsPrivate, SiteID)
  VALUES (LinkName, LinkAddress, LinkDesc, TargetType, IsPrivate, SiteID);
END //

CREATE PROCEDURE Melnovel_Link_Update(IN LinkName VARCHAR(50), IN LinkAddress VARCHAR(550),
    IN LinkDesc VARCHAR(450), IN TargetType INT, IN IsPrivate INT, IN LinkID INT, IN SiteID INT)
BEGIN
  UPDATE Link l
  SET l.LinkName = LinkName, l.LinkAddress = LinkAddress, l.LinkDesc = LinkDesc, l.TargetType = TargetType,
      l.IsPrivate = IsPrivate
  WHERE l.LinkID = LinkID AND l.SiteID = SiteID;
END //

CREATE PROCEDURE Melnovel_Link_Delete(IN LinkID INT, IN SiteID INT)
BEGIN
  DELETE t FROM TempLinkCat t JOIN Link l ON l.LinkID = t.LinkID WHERE l.LinkID = LinkID AND l.SiteID = SiteID;
  DELETE l FROM Link l WHERE l.LinkID = LinkID AND l.SiteID = SiteID;
END //

CREATE PROCEDURE Melnovel_Link_GetByID(IN LinkID INT, IN SiteID INT)
BEGIN
  SELECT l.LinkID, l.LinkName, l.LinkAddress, l.LinkDesc, l.TargetType, l.IsPrivate
  FROM Link l WHERE l.LinkID = LinkID AND l.SiteID = SiteID;
END //

-- The links of category LinkCat; 0 (the "View all categories" choice) gives all the site's links.
CREATE PROCEDURE Melnovel_Link_getAll(IN LinkCat INT, IN SiteID INT)
BEGIN
  SELECT l.LinkID, l.LinkName, l.LinkAddress, l.LinkDesc, l.TargetType, l.IsPrivate
  FROM Link l
  WHERE l.SiteID = SiteID
    AND (LinkCat = 0 OR EXISTS (SELECT 1 FROM TempLinkCat t WHERE t.LinkID = l.LinkID AND t.CatID = LinkCat))
  ORDER BY l.LinkName, l.LinkID;
END //

-- The categories one link is in.
CREATE PROCEDURE Melnovel_Link_GetAllCat(IN LinkID INT, IN SiteID INT)
BEGIN
  SELECT c.CatID, c.CatName
  FROM TempLinkCat t JOIN LinkCategory c ON c.CatID = t.CatID
  WHERE t.LinkID = LinkID AND c.SiteID = SiteID
  ORDER BY c.CatName;
END //

-- Link.Create gives back no id, so Type 0 files the newest link (the one just created) under CatID;
-- any other Type files the link LinkID.
CREATE PROCEDURE Melnovel_Link_SetTempLinkCat(IN CatID INT, IN Type INT, IN LinkID INT)
BEGIN
  INSERT INTO TempLinkCat (CatID, LinkID)
  SELECT CatID, CASE WHEN Type = 0 THEN (SELECT MAX(l.LinkID) FROM Link l) ELSE LinkID END;
END //

CREATE PROCEDURE Melnovel_Link_RemoveTempLinkCat(IN LinkID INT)
BEGIN
  DELETE t FROM TempLinkCat t WHERE t.LinkID = LinkID;
END //

-- ---------------------------------------------------------------- Link categories

CREATE PROCEDURE Melnovel_LinkCat_Create(IN CatName VARCHAR(50), IN Description VARCHAR(450), IN SiteID INT)
BEGIN
  INSERT INTO LinkCategory (CatName, Description, SiteID) VALUES (CatName, Description, SiteID);
END //

CREATE PROCEDURE Melnovel_LinkCat_Update(IN CatID INT, IN CatName VARCHAR(50), IN Description VARCHAR(450),
    IN SiteID INT)
BEGIN
  UPDATE LinkCategory c SET c.CatName = CatName, c.Description = Description
  WHERE c.CatID = CatID AND c.SiteID = SiteID;
END //

CREATE PROCEDURE Melnovel_LinkCat_Delete(IN CatID INT, IN SiteID INT)
BEGIN
  DELETE t FROM TempLinkCat t JOIN LinkCategory c ON c.CatID = t.CatID WHERE c.CatID = CatID AND c.SiteID = SiteID;
  DELETE c FROM LinkCategory c WHERE c.CatID = CatID AND c.SiteID = SiteID;
END //

-- CatName arrives wrapped in '%' by the caller.
CREATE PROCEDURE Melnovel_LinkCat_GetByName(IN CatName VARCHAR(50), IN SiteID INT)
BEGIN
  SELECT c.CatID, c.CatName, c.Description
  FROM LinkCategory c WHERE c.CatName LIKE CatName AND c.SiteID = SiteID
  ORDER BY c.CatName;
END //

-- TotalLink: how many links the category holds (WriteLinkCat type 5 skips empty ones).
CREATE PROCEDURE Melnovel_LinkCat_GetAll(IN SiteID INT)
BEGIN
  SELECT c.CatID, c.CatName, c.Description,
         (SELECT COUNT(*) FROM TempLinkCat t JOIN Link l ON l.LinkID = t.LinkID WHERE t.CatID = c.CatID) AS TotalLink
  FROM LinkCategory c WHERE c.SiteID = SiteID
  ORDER BY c.CatName;
END //

CREATE PROCEDURE Melnovel_LinkCat_GetByID(IN CatID INT, IN SiteID INT)
BEGIN
  SELECT c.CatID, c.CatName, c.Description FROM LinkCategory c WHERE c.CatID = CatID AND c.SiteID = SiteID;
END //

DELIMITER ;
