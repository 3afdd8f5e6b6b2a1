-- Articles, categories, tags, votes, the month post counts and the site statistics (MariaDB).
-- Worked out from their callers: DAL/ArticleProvider.vb, DAL/CategoryProvider.vb, DAL/TagProvider.vb,
-- DAL/VoteProvider.vb, Analytics/Analytic.vb and FenlaRenDataContext.vb. Parameter names are the
-- callers' names without '@'; columns are qualified by table aliases where a parameter has the
-- same name. Boolean flags are TINYINT(1) and are selected as plain columns, so they reach
-- SqlClient as Boolean (the BLL reads them with Boolean.Parse).
-- Tables used here but owned elsewhere: Comment, Page (comments_pages_links.sql), Melnovel_tblUser
-- (admin.sql).

CREATE TABLE tbl_Config (
  SiteID INT NOT NULL PRIMARY KEY,
  WebName VARCHAR(250)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE Article (
  ArticlesID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Title VARCHAR(550),
  TitleNone VARCHAR(550),
  Abstract VARCHAR(4000),
  IsPicture TINYINT(1) NOT NULL DEFAULT 0,
  IsMedia TINYINT(1) NOT NULL DEFAULT 0,
  Approved TINYINT(1) NOT NULL DEFAULT 0,
  CommentsEnabled TINYINT(1) NOT NULL DEFAULT 0,
  IsTopPage TINYINT(1) NOT NULL DEFAULT 0,
  IsVote TINYINT(1) NOT NULL DEFAULT 0,
  ExpireDate DATETIME,
  ReleaseDate DATETIME,
  CreatedDate DATETIME,
  ImagePath VARCHAR(150),
  ArticlePassword VARCHAR(150),
  PostVisible INT,
  ArticlePath VARCHAR(600),
  -- The author: a Melnovel_tblUser.ID.
  UserID INT,
  ViewCount INT NOT NULL DEFAULT 0,
  -- Views since the start of the month (Melnovel_Article_UpdateCountMonth starts it again);
  -- the most-viewed box ranks by it.
  ViewCountMonth INT NOT NULL DEFAULT 0,
  -- Products only (Melnovel_Product_Create).
  Price INT,
  SiteID INT,
  KEY ix_Article_Site (SiteID, ReleaseDate)
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE ArticleCategory (
  CatID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Title VARCHAR(250),
  TitleNone VARCHAR(250),
  Description VARCHAR(350),
  -- The parent category's CatID, 0 for a top-level category.
  SubCat INT NOT NULL DEFAULT 0,
  CatIndex INT NOT NULL DEFAULT 0,
  SiteID INT
) DEFAULT CHARSET=utf8mb4;

-- An article's categories. Type is the value the caller passes to SetTempArticleCat, kept with
-- the link.
CREATE TABLE TempArticleCat (
  CatID INT,
  ArticleID INT,
  Type INT NOT NULL DEFAULT 0,
  KEY ix_TempArticleCat_Article (ArticleID),
  KEY ix_TempArticleCat_Cat (CatID)
) DEFAULT CHARSET=utf8mb4;

-- TotalTag is the number of articles that carry the tag.
CREATE TABLE Tag (
  TagID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  TagName VARCHAR(50),
  TotalTag INT NOT NULL DEFAULT 0,
  SiteID INT
) DEFAULT CHARSET=utf8mb4;

CREATE TABLE TagArticle (
  TagID INT,
  ArticleID INT,
  KEY ix_TagArticle_Article (ArticleID),
  KEY ix_TagArticle_Tag (TagID)
) DEFAULT CHARSET=utf8mb4;

-- Votes and TotalRating add up every vote the article gets.
CREATE TABLE ArticleVote (
  ArticleID INT NOT NULL PRIMARY KEY,
  Votes DOUBLE NOT NULL DEFAULT 0,
  TotalRating INT NOT NULL DEFAULT 0
) DEFAULT CHARSET=utf8mb4;

-- Posts a month, for the archive box (Articles.WriteArchive). Name is the month and year as
-- 'MM-yyyy' (e.g. '03-2024'; 'M-yyyy' also reads right): WriteArchive takes the month from the
-- first two and the year from the last four of its last seven characters. value is the count.
-- Melnovel_PostCount_Update/_Substract (datacontext.sql) change it.
CREATE TABLE PostCount (
  Name VARCHAR(10) NOT NULL,
  Type INT,
  value INT NOT NULL DEFAULT 0,
  SiteID INT
) DEFAULT CHARSET=utf8mb4;

DELIMITER //

-- ---------------------------------------------------------------- articles: write

-- Sends no SiteID: the article belongs to its author's site (site 1 when the author is unknown).
CREATE PROCEDURE Melnovel_Article_Create(
  IN Title VARCHAR(550), IN IsPicture INT, IN Abstract VARCHAR(4000), IN Approved INT,
  IN CommentsEnabled INT, IN ExpireDate DATETIME, IN ReleaseDate DATETIME, IN ImagePath VARCHAR(150),
  IN IsMedia INT, IN TitleNone VARCHAR(550), IN ArticlePassword VARCHAR(150), IN PostVisible INT,
  IN ArticlePath VARCHAR(600), IN UserID INT, IN CreateDate DATETIME, IN IsTopPage INT, IN IsVote INT)
BEGIN
  DECLARE newID INT;
  INSERT INTO Article (Title, IsPicture, Abstract, Approved, CommentsEnabled, ExpireDate, ReleaseDate,
      ImagePath, IsMedia, TitleNone, ArticlePassword, PostVisible, ArticlePath, UserID, CreatedDate,
      IsTopPage, IsVote, SiteID)
    VALUES (Title, IFNULL(IsPicture, 0), Abstract, IFNULL(Approved, 0), IFNULL(CommentsEnabled, 0),
      ExpireDate, ReleaseDate, ImagePath, IFNULL(IsMedia, 0), TitleNone, ArticlePassword, PostVisible,
      ArticlePath, UserID, CreateDate, IFNULL(IsTopPage, 0), IFNULL(IsVote, 0),
      IFNULL((SELECT u.SiteID FROM Melnovel_tblUser u WHERE u.ID = UserID), 1));
  SET newID = LAST_INSERT_ID();
  SELECT a.ArticlesID, a.Title, a.TitleNone, a.Abstract, a.IsMedia, a.IsPicture, a.Approved,
      a.CommentsEnabled, a.IsTopPage, a.IsVote, a.ViewCount, a.ReleaseDate, a.CreatedDate, a.ExpireDate,
      a.ArticlePassword, a.PostVisible, a.ArticlePath, a.ImagePath, a.UserID,
      (SELECT COUNT(*) FROM Comment c WHERE c.ArticleID = a.ArticlesID) AS TotalComment
    FROM Article a WHERE a.ArticlesID = newID;
END //

CREATE PROCEDURE Melnovel_Product_Create(
  IN Title VARCHAR(550), IN ReleaseDate DATETIME, IN ImagePath VARCHAR(150), IN TitleNone VARCHAR(550),
  IN PostVisible INT, IN ArticlePath VARCHAR(600), IN CreateDate DATETIME, IN Price INT, IN SiteID INT)
BEGIN
  DECLARE newID INT;
  INSERT INTO Article (Title, ReleaseDate, ImagePath, TitleNone, PostVisible, ArticlePath, CreatedDate,
      Price, SiteID)
    VALUES (Title, ReleaseDate, ImagePath, TitleNone, PostVisible, ArticlePath, CreateDate, Price, SiteID);
  SET newID = LAST_INSERT_ID();
  SELECT a.ArticlesID, a.Title, a.TitleNone, a.ViewCount, a.ReleaseDate, a.CreatedDate, a.PostVisible,
      a.ArticlePath, a.ImagePath, a.Price
    FROM Article a WHERE a.ArticlesID = newID;
END //

CREATE PROCEDURE Melnovel_Article_Update(
  IN Title VARCHAR(550), IN IsPicture INT, IN Abstract VARCHAR(4000), IN Approved INT,
  IN CommentsEnabled INT, IN ExpireDate DATETIME, IN ReleaseDate DATETIME, IN ImagePath VARCHAR(150),
  IN ArticlesID INT, IN IsMedia INT, IN TitleNone VARCHAR(550), IN ArticlePassword VARCHAR(150),
  IN PostVisible INT, IN ArticlePath VARCHAR(600), IN IsTopPage INT, IN IsVote INT)
BEGIN
  UPDATE Article a SET a.Title = Title, a.IsPicture = IFNULL(IsPicture, 0), a.Abstract = Abstract,
      a.Approved = IFNULL(Approved, 0), a.CommentsEnabled = IFNULL(CommentsEnabled, 0),
      a.ExpireDate = ExpireDate, a.ReleaseDate = ReleaseDate, a.ImagePath = ImagePath,
      a.IsMedia = IFNULL(IsMedia, 0), a.TitleNone = TitleNone, a.ArticlePassword = ArticlePassword,
      a.PostVisible = PostVisible, a.ArticlePath = ArticlePath, a.IsTopPage = IFNULL(IsTopPage, 0),
      a.IsVote = IFNULL(IsVote, 0)
    WHERE a.ArticlesID = ArticlesID;
END //

-- Removes the article with its category links, tag links and votes (the site lowers the tags'
-- counts through Tags.UpdateTotalArticle first, and deletes comments through Comments).
CREATE PROCEDURE Melnovel_Article_Delete(IN ArticlesID INT, IN SiteID INT)
BEGIN
  IF EXISTS (SELECT 1 FROM Article a WHERE a.ArticlesID = ArticlesID AND a.SiteID = SiteID) THEN
    DELETE FROM TempArticleCat WHERE TempArticleCat.ArticleID = ArticlesID;
    DELETE FROM TagArticle WHERE TagArticle.ArticleID = ArticlesID;
    DELETE FROM ArticleVote WHERE ArticleVote.ArticleID = ArticlesID;
    DELETE FROM Article WHERE Article.ArticlesID = ArticlesID;
  END IF;
END //

CREATE PROCEDURE Melnovel_Article_UpdatePath(IN ArticlePath VARCHAR(600), IN ArticleID INT)
BEGIN
  UPDATE Article a SET a.ArticlePath = ArticlePath WHERE a.ArticlesID = ArticleID;
END //

CREATE PROCEDURE Melnovel_Article_SetTempArticleCat(IN CatID INT, IN Type INT, IN ArticleID INT)
BEGIN
  INSERT INTO TempArticleCat (CatID, ArticleID, Type) VALUES (CatID, ArticleID, IFNULL(Type, 0));
END //

CREATE PROCEDURE Melnovel_Article_RemoveTempArticleCat(IN ArticleID INT)
BEGIN
  DELETE FROM TempArticleCat WHERE TempArticleCat.ArticleID = ArticleID;
END //

-- Counts a view (ViewCount and this month's ViewCountMonth). Returns no rows: the data context
-- reads only its return status.
CREATE PROCEDURE Melnovel_Article_UpdateCount(IN ArticleID INT)
BEGIN
  UPDATE Article a SET a.ViewCount = a.ViewCount + 1, a.ViewCountMonth = a.ViewCountMonth + 1
    WHERE a.ArticlesID = ArticleID;
END //

-- Run at the start of a month: the month's view counts start again from zero.
CREATE PROCEDURE Melnovel_Article_UpdateCountMonth()
BEGIN
  UPDATE Article SET ViewCountMonth = 0;
END //

-- ---------------------------------------------------------------- articles: read
-- Listings give the columns of Melnovel_Article_GetByCatResult (src/SearchResult.vb), a superset of
-- Melnovel_Article_GetResult's and Melnovel_Article_FindResult's. Those that carry Approved leave
-- the choice to the caller (the admin pages list drafts too); those without it, and the page
-- parts and feeds, give approved articles only.

CREATE PROCEDURE Melnovel_Article_GetAll(IN SiteID INT)
BEGIN
  SELECT a.ArticlesID, a.Title, a.Abstract, a.TitleNone, a.CreatedDate, a.ReleaseDate, a.Approved,
      a.ArticlePath, a.PostVisible, a.ViewCount, IFNULL(u.UserName, '') AS UserName, a.IsMedia,
      a.IsPicture, a.ImagePath,
      (SELECT COUNT(*) FROM Comment c WHERE c.ArticleID = a.ArticlesID) AS TotalComment
    FROM Article a LEFT JOIN Melnovel_tblUser u ON u.ID = a.UserID
    WHERE a.SiteID = SiteID
    ORDER BY a.ReleaseDate DESC, a.ArticlesID DESC;
END //

-- First result set: the category's articles, each with CategoryName (Articles.WriteRss reads it
-- from the first row; FenlaRenDataContext maps this set to Melnovel_Article_GetByCatResult).
-- Second: the category's approved articles for the feed.
CREATE PROCEDURE Melnovel_Article_GetByCat(IN CatID INT, IN SiteID INT)
BEGIN
  SELECT a.ArticlesID, a.Title, a.Abstract, a.TitleNone, a.CreatedDate, a.ReleaseDate, a.Approved,
      a.ArticlePath, a.PostVisible, a.ViewCount, IFNULL(u.UserName, '') AS UserName, a.IsMedia,
      a.IsPicture, a.ImagePath,
      (SELECT COUNT(*) FROM Comment c WHERE c.ArticleID = a.ArticlesID) AS TotalComment,
      ac.CatID, ac.Title AS CategoryName
    FROM TempArticleCat t
      JOIN Article a ON a.ArticlesID = t.ArticleID
      JOIN ArticleCategory ac ON ac.CatID = t.CatID
      LEFT JOIN Melnovel_tblUser u ON u.ID = a.UserID
    WHERE t.CatID = CatID AND a.SiteID = SiteID
    ORDER BY a.ReleaseDate DESC, a.ArticlesID DESC;
  SELECT a.ArticlesID, a.Title, a.Abstract, a.ArticlePath, a.ReleaseDate
    FROM TempArticleCat t JOIN Article a ON a.ArticlesID = t.ArticleID
    WHERE t.CatID = CatID AND a.SiteID = SiteID AND a.Approved = 1
    ORDER BY a.ReleaseDate DESC, a.ArticlesID DESC;
END //

CREATE PROCEDURE Melnovel_Article_GetByTag(IN TagID INT, IN SiteID INT)
BEGIN
  SELECT g.TagName, a.ArticlesID, a.Title, a.Abstract, a.TitleNone, a.CreatedDate, a.ReleaseDate,
      a.Approved, a.ArticlePath, a.PostVisible, a.ViewCount, IFNULL(u.UserName, '') AS UserName,
      a.IsMedia, a.IsPicture, a.ImagePath,
      (SELECT COUNT(*) FROM Comment c WHERE c.ArticleID = a.ArticlesID) AS TotalComment
    FROM TagArticle ta
      JOIN Tag g ON g.TagID = ta.TagID
      JOIN Article a ON a.ArticlesID = ta.ArticleID
      LEFT JOIN Melnovel_tblUser u ON u.ID = a.UserID
    WHERE ta.TagID = TagID AND a.SiteID = SiteID
    ORDER BY a.ReleaseDate DESC, a.ArticlesID DESC;
END //

CREATE PROCEDURE Melnovel_Article_GetByTagInside(IN TagID INT, IN SiteID INT)
BEGIN
  CALL Melnovel_Article_GetByTag(TagID, SiteID);
END //

-- Every column of the article, for the edit forms (GetByEdit, GetProEdit).
CREATE PROCEDURE Melnovel_Article_GetByEdit(IN ArticleID INT)
BEGIN
  SELECT a.ArticlesID, a.Title, a.TitleNone, a.Abstract, a.IsMedia, a.IsPicture, a.Approved,
      a.CommentsEnabled, a.IsTopPage, a.IsVote, a.ViewCount, a.ReleaseDate, a.CreatedDate, a.ExpireDate,
      a.ArticlePassword, a.PostVisible, a.ArticlePath, a.ImagePath, a.UserID, a.Price, a.SiteID
    FROM Article a WHERE a.ArticlesID = ArticleID;
END //

CREATE PROCEDURE Melnovel_Article_GetByID(IN ArticlesID INT)
BEGIN
  SELECT a.ArticlesID, a.Title, a.TitleNone, a.Abstract, a.IsMedia, a.IsPicture, a.Approved,
      a.CommentsEnabled, a.IsVote, a.ViewCount, a.ReleaseDate, a.CreatedDate, a.ArticlePassword,
      a.PostVisible, a.ArticlePath, a.ImagePath,
      (SELECT COUNT(*) FROM Comment c WHERE c.ArticleID = a.ArticlesID) AS TotalComment
    FROM Article a WHERE a.ArticlesID = ArticlesID;
END //

-- The ten approved articles of the category released before the given one, newest first. The
-- reader overload sends no SiteID: then the article's own site is used.
CREATE PROCEDURE Melnovel_Article_GetOlder(IN ArticleID INT, IN CatID INT, IN SiteID INT)
BEGIN
  SELECT a.ArticlesID, a.Title, a.Abstract, a.TitleNone, a.CreatedDate, a.ReleaseDate, a.Approved,
      a.ArticlePath, a.PostVisible, a.ViewCount, IFNULL(u.UserName, '') AS UserName, a.IsMedia,
      a.IsPicture, a.ImagePath,
      (SELECT COUNT(*) FROM Comment c WHERE c.ArticleID = a.ArticlesID) AS TotalComment
    FROM Article cur
      JOIN TempArticleCat t ON t.CatID = CatID
      JOIN Article a ON a.ArticlesID = t.ArticleID
      LEFT JOIN Melnovel_tblUser u ON u.ID = a.UserID
    WHERE cur.ArticlesID = ArticleID AND a.SiteID = IFNULL(SiteID, cur.SiteID) AND a.Approved = 1
      AND (a.ReleaseDate < cur.ReleaseDate OR (a.ReleaseDate = cur.ReleaseDate AND a.ArticlesID < cur.ArticlesID))
    ORDER BY a.ReleaseDate DESC, a.ArticlesID DESC
    LIMIT 10;
END //

-- The article's categories.
CREATE PROCEDURE Melnovel_Article_GetAllCat(IN ArticlesID INT)
BEGIN
  SELECT ac.CatID, ac.SubCat, ac.Title, ac.TitleNone, t.Type
    FROM TempArticleCat t JOIN ArticleCategory ac ON ac.CatID = t.CatID
    WHERE t.ArticleID = ArticlesID
    ORDER BY ac.CatIndex, ac.CatID;
END //

-- The article's tags.
CREATE PROCEDURE Melnovel_Article_GetAllTag(IN ArticlesID INT)
BEGIN
  SELECT g.TagID, g.TagName, g.TotalTag
    FROM TagArticle ta JOIN Tag g ON g.TagID = ta.TagID
    WHERE ta.ArticleID = ArticlesID
    ORDER BY g.TagName;
END //

-- "Bài mới nhất" box: the ten newest approved articles.
CREATE PROCEDURE Melnovel_Article_GetTop10Last(IN SiteID INT)
BEGIN
  SELECT a.ArticlesID, a.Title, a.ArticlePath, a.ReleaseDate
    FROM Article a WHERE a.SiteID = SiteID AND a.Approved = 1
    ORDER BY a.ReleaseDate DESC, a.ArticlesID DESC
    LIMIT 10;
END //

-- "Bài xem nhiều" box: the ten approved articles most viewed this month (then overall).
CREATE PROCEDURE Melnovel_Article_GetTop10View(IN SiteID INT)
BEGIN
  SELECT a.ArticlesID, a.Title, a.ArticlePath, a.ViewCount, a.ViewCountMonth
    FROM Article a WHERE a.SiteID = SiteID AND a.Approved = 1
    ORDER BY a.ViewCountMonth DESC, a.ViewCount DESC, a.ArticlesID DESC
    LIMIT 10;
END //

-- The archive box: one row a month, newest year first and, within a year, newest month first.
CREATE PROCEDURE Melnovel_PostCount_GetAll(IN SiteID INT)
BEGIN
  SELECT p.Name, p.value
    FROM PostCount p WHERE p.SiteID = SiteID
    ORDER BY CAST(SUBSTRING_INDEX(p.Name, '-', -1) AS UNSIGNED) DESC,
      CAST(SUBSTRING_INDEX(p.Name, '-', 1) AS UNSIGNED) DESC;
END //

-- The home feed: the twenty newest approved articles, whatever their category.
CREATE PROCEDURE Melnovel_Article_GetTop20NoCat(IN SiteID INT)
BEGIN
  SELECT a.ArticlesID, a.Title, a.Abstract, a.ArticlePath, a.ReleaseDate
    FROM Article a WHERE a.SiteID = SiteID AND a.Approved = 1
    ORDER BY a.ReleaseDate DESC, a.ArticlesID DESC
    LIMIT 20;
END //

-- The home page's stories: the ten newest approved articles marked for the top page (IsTopPage).
CREATE PROCEDURE Melnovel_Article_GetTopStory(IN SiteID INT)
BEGIN
  SELECT a.ArticlesID, a.Title, a.Abstract, a.TitleNone, a.CreatedDate, a.ReleaseDate, a.Approved,
      a.ArticlePath, a.PostVisible, a.ViewCount, IFNULL(u.UserName, '') AS UserName, a.IsMedia,
      a.IsPicture, a.ImagePath,
      (SELECT COUNT(*) FROM Comment c WHERE c.ArticleID = a.ArticlesID) AS TotalComment
    FROM Article a LEFT JOIN Melnovel_tblUser u ON u.ID = a.UserID
    WHERE a.SiteID = SiteID AND a.Approved = 1 AND a.IsTopPage = 1
    ORDER BY a.ReleaseDate DESC, a.ArticlesID DESC
    LIMIT 10;
END //

-- The public article list (Melnovel_Article_GetResult has no Approved: approved only).
CREATE PROCEDURE Melnovel_Article_Get(IN SiteID INT)
BEGIN
  SELECT a.ArticlesID, a.Title, a.Abstract, a.TitleNone, a.CreatedDate, a.ReleaseDate, a.Approved,
      a.ArticlePath, a.PostVisible, a.ViewCount, IFNULL(u.UserName, '') AS UserName, a.IsMedia,
      a.IsPicture, a.ImagePath,
      (SELECT COUNT(*) FROM Comment c WHERE c.ArticleID = a.ArticlesID) AS TotalComment
    FROM Article a LEFT JOIN Melnovel_tblUser u ON u.ID = a.UserID
    WHERE a.SiteID = SiteID AND a.Approved = 1
    ORDER BY a.ReleaseDate DESC, a.ArticlesID DESC;
END //

-- Search: KeyWord is a LIKE pattern (ArticleProvider.Find wraps it in %), matched against the
-- title and the abstract. CatID NULL (not sent) or 0 ("all categories") searches every category.
CREATE PROCEDURE Melnovel_Article_Find(IN KeyWord VARCHAR(1000), IN CatID INT, IN SiteID INT)
BEGIN
  SELECT a.ArticlesID, a.Title, a.Abstract, a.TitleNone, a.CreatedDate, a.ReleaseDate, a.Approved,
      a.ArticlePath, a.PostVisible, a.ViewCount, IFNULL(u.UserName, '') AS UserName, a.IsMedia,
      a.IsPicture, a.ImagePath,
      (SELECT COUNT(*) FROM Comment c WHERE c.ArticleID = a.ArticlesID) AS TotalComment
    FROM Article a LEFT JOIN Melnovel_tblUser u ON u.ID = a.UserID
    WHERE a.SiteID = SiteID AND a.Approved = 1
      AND (a.Title LIKE KeyWord OR a.Abstract LIKE KeyWord)
      AND (IFNULL(CatID, 0) = 0
        OR EXISTS (SELECT 1 FROM TempArticleCat t WHERE t.ArticleID = a.ArticlesID AND t.CatID = CatID))
    ORDER BY a.ReleaseDate DESC, a.ArticlesID DESC;
END //

-- ---------------------------------------------------------------- categories

CREATE PROCEDURE Melnovel_ArticleCategory_Create(
  IN Title VARCHAR(250), IN Description VARCHAR(350), IN SubCat INT, IN CatIndex INT,
  IN TitleNone VARCHAR(250), IN SiteID INT)
BEGIN
  INSERT INTO ArticleCategory (Title, Description, SubCat, CatIndex, TitleNone, SiteID)
    VALUES (Title, Description, IFNULL(SubCat, 0), IFNULL(CatIndex, 0), TitleNone, SiteID);
END //

CREATE PROCEDURE Melnovel_ArticleCategory_Update(
  IN Title VARCHAR(250), IN Description VARCHAR(350), IN SubCat INT, IN CatIndex INT, IN CatID INT,
  IN TitleNone VARCHAR(250))
BEGIN
  UPDATE ArticleCategory ac SET ac.Title = Title, ac.Description = Description,
      ac.SubCat = IFNULL(SubCat, 0), ac.CatIndex = IFNULL(CatIndex, 0), ac.TitleNone = TitleNone
    WHERE ac.CatID = CatID;
END //

-- Removes the category and its article links (the articles stay).
CREATE PROCEDURE Melnovel_ArticleCategory_Delete(IN CatID INT, IN SiteID INT)
BEGIN
  IF EXISTS (SELECT 1 FROM ArticleCategory ac WHERE ac.CatID = CatID AND ac.SiteID = SiteID) THEN
    DELETE FROM TempArticleCat WHERE TempArticleCat.CatID = CatID;
    DELETE FROM ArticleCategory WHERE ArticleCategory.CatID = CatID;
  END IF;
END //

-- The categories under SubCat (0: the top level), in menu order, with their article counts.
CREATE PROCEDURE Melnovel_ArticleCategory_GetParent(IN SubCat INT, IN SiteID INT)
BEGIN
  SELECT ac.CatID, ac.Title, ac.TitleNone, ac.Description, ac.SubCat, ac.CatIndex,
      (SELECT COUNT(*) FROM TempArticleCat t WHERE t.CatID = ac.CatID) AS TotalArticles
    FROM ArticleCategory ac
    WHERE ac.SubCat = SubCat AND ac.SiteID = SiteID
    ORDER BY ac.CatIndex, ac.CatID;
END //

CREATE PROCEDURE Melnovel_ArtileCategory_GetByID(IN ID INT, IN SiteID INT)
BEGIN
  SELECT ac.CatID, ac.Title, ac.TitleNone, ac.Description, ac.SubCat, ac.CatIndex
    FROM ArticleCategory ac WHERE ac.CatID = ID AND ac.SiteID = SiteID;
END //

-- ---------------------------------------------------------------- tags

-- Tags the article with TagName: the site's tag of that name, made when there is none. TotalTag
-- goes up by one when the article did not carry the tag yet.
CREATE PROCEDURE Melnovel_Tag_Create(IN ArticleID INT, IN TagName VARCHAR(50), IN SiteID INT)
BEGIN
  DECLARE id INT;
  SELECT MIN(g.TagID) INTO id FROM Tag g WHERE g.TagName = TagName AND g.SiteID = SiteID;
  IF id IS NULL THEN
    INSERT INTO Tag (TagName, TotalTag, SiteID) VALUES (TagName, 0, SiteID);
    SET id = LAST_INSERT_ID();
  END IF;
  IF NOT EXISTS (SELECT 1 FROM TagArticle ta WHERE ta.TagID = id AND ta.ArticleID = ArticleID) THEN
    INSERT INTO TagArticle (TagID, ArticleID) VALUES (id, ArticleID);
    UPDATE Tag g SET g.TotalTag = g.TotalTag + 1 WHERE g.TagID = id;
  END IF;
END //

-- Renames a tag. TagUpdateStatus 1: another tag of the site has that name, nothing changed;
-- 0: renamed.
CREATE PROCEDURE Melnovel_Tags_UpdateTagName(IN TagName VARCHAR(50), IN TagID INT, IN SiteID INT)
BEGIN
  IF EXISTS (SELECT 1 FROM Tag g WHERE g.TagName = TagName AND g.SiteID = SiteID AND g.TagID <> TagID) THEN
    SELECT 1 AS TagUpdateStatus;
  ELSE
    UPDATE Tag g SET g.TagName = TagName WHERE g.TagID = TagID AND g.SiteID = SiteID;
    SELECT 0 AS TagUpdateStatus;
  END IF;
END //

CREATE PROCEDURE Melnovel_Tags_Delete(IN TagID INT, IN SiteID INT)
BEGIN
  IF EXISTS (SELECT 1 FROM Tag g WHERE g.TagID = TagID AND g.SiteID = SiteID) THEN
    DELETE FROM TagArticle WHERE TagArticle.TagID = TagID;
    DELETE FROM Tag WHERE Tag.TagID = TagID;
  END IF;
END //

CREATE PROCEDURE Melnovel_Tags_GetByID(IN TagID INT, IN SiteID INT)
BEGIN
  SELECT g.TagID, g.TagName, g.TotalTag FROM Tag g WHERE g.TagID = TagID AND g.SiteID = SiteID;
END //

-- The article's tags (Tags.GetTagByArticleEdit and GetTag).
CREATE PROCEDURE Melnovel_Tags_GetByArticle(IN ArticleID INT)
BEGIN
  SELECT g.TagID, g.TagName, g.TotalTag
    FROM TagArticle ta JOIN Tag g ON g.TagID = ta.TagID
    WHERE ta.ArticleID = ArticleID
    ORDER BY g.TagName;
END //

-- The article's tags with their counts (Tags.UpdateTotalArticle).
CREATE PROCEDURE Melnovel_Tags_GetByArticleID(IN ArticleID INT)
BEGIN
  SELECT g.TagID, g.TagName, g.TotalTag
    FROM TagArticle ta JOIN Tag g ON g.TagID = ta.TagID
    WHERE ta.ArticleID = ArticleID;
END //

CREATE PROCEDURE Melnovel_TagsGetAll(IN SiteID INT)
BEGIN
  SELECT g.TagID, g.TagName, g.TotalTag FROM Tag g WHERE g.SiteID = SiteID ORDER BY g.TagName;
END //

-- The cloud's data (Tags.GetCloud reads TagID, TagName and TotalTag).
CREATE PROCEDURE Melnovel_Tags_GetAll(IN SiteID INT)
BEGIN
  SELECT g.TagID, g.TagName, g.TotalTag FROM Tag g WHERE g.SiteID = SiteID ORDER BY g.TagName;
END //

CREATE PROCEDURE Melnovel_Tags_UpdateTotalArticle(IN TagID INT, IN TotalTag INT)
BEGIN
  UPDATE Tag g SET g.TotalTag = TotalTag WHERE g.TagID = TagID;
END //

-- ---------------------------------------------------------------- votes

-- Adds a vote to the article's totals and gives them back.
CREATE PROCEDURE Melnovel_ArticleVote_Create(IN ArticleID INT, IN Votes DOUBLE, IN TotalRating INT)
BEGIN
  IF EXISTS (SELECT 1 FROM ArticleVote v WHERE v.ArticleID = ArticleID) THEN
    UPDATE ArticleVote v SET v.Votes = v.Votes + IFNULL(Votes, 0),
        v.TotalRating = v.TotalRating + IFNULL(TotalRating, 0)
      WHERE v.ArticleID = ArticleID;
  ELSE
    INSERT INTO ArticleVote (ArticleID, Votes, TotalRating)
      VALUES (ArticleID, IFNULL(Votes, 0), IFNULL(TotalRating, 0));
  END IF;
  SELECT v.ArticleID, v.Votes, v.TotalRating FROM ArticleVote v WHERE v.ArticleID = ArticleID;
END //

-- ---------------------------------------------------------------- statistics

-- The site's totals. TotalComment0 and TotalComment1 count the comments of Status 0 and 1.
CREATE PROCEDURE Melnovel_Statitics_View(IN SiteID INT)
BEGIN
  SELECT
    (SELECT COUNT(*) FROM Article a WHERE a.SiteID = SiteID) AS TotalArticle,
    (SELECT COUNT(*) FROM Page p WHERE p.SiteID = SiteID) AS TotalPage,
    (SELECT COUNT(*) FROM ArticleCategory ac WHERE ac.SiteID = SiteID) AS TotalCat,
    (SELECT COUNT(*) FROM Tag g WHERE g.SiteID = SiteID) AS TotalTag,
    (SELECT COUNT(*) FROM Comment c WHERE c.SiteID = SiteID) AS TotalComment,
    (SELECT COUNT(*) FROM Comment c WHERE c.SiteID = SiteID AND c.Status = 0) AS TotalComment0,
    (SELECT COUNT(*) FROM Comment c WHERE c.SiteID = SiteID AND c.Status = 1) AS TotalComment1;
END //

DELIMITER ;
