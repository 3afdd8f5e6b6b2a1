-- Procedures that only FenlaRenDataContext calls (the other ones it calls are in articles.sql).
-- Listings give the columns of their result classes (src/Melnovel_*Result*.vb); LINQ to SQL binds
-- them by name. As in articles.sql, a listing whose result carries Approved leaves the choice to
-- the caller; one without it gives published rows only.

DELIMITER //

-- The articles of the site's user named UserName, newest first.
CREATE PROCEDURE Melnovel_Article_GetByUser(IN UserName VARCHAR(30), IN SiteID INT)
BEGIN
  SELECT a.ArticlesID, a.Title, a.Abstract, a.TitleNone, a.CreatedDate, a.ReleaseDate, a.Approved,
      a.ArticlePath, a.PostVisible, a.ViewCount, u.UserName, a.IsMedia, a.IsPicture, a.ImagePath,
      (SELECT COUNT(*) FROM Comment c WHERE c.ArticleID = a.ArticlesID) AS TotalComment
    FROM Article a JOIN Melnovel_tblUser u ON u.ID = a.UserID
    WHERE u.UserName = UserName AND a.SiteID = SiteID
    ORDER BY a.ReleaseDate DESC, a.ArticlesID DESC;
END //

-- Whom to alert of a new comment by AddedBy: the other people who left a shown comment on the
-- same article (ArticleId > 0) or, for a page comment (ArticleId 0 or not sent), the same page.
-- One row per name and address.
CREATE PROCEDURE Melnovel_Comments_GetByEmail(IN AddedBy VARCHAR(50), IN PageID VARCHAR(30), IN ArticleId INT)
BEGIN
  SELECT DISTINCT c.AddedByEmail, c.AddedBy
    FROM Comment c
    WHERE c.Status = 1 AND NOT (c.AddedBy <=> AddedBy)
      AND (IF(IFNULL(ArticleId, 0) > 0, c.ArticleID = ArticleId, c.PageID = PageID));
END //

-- The month counts that Melnovel_PostCount_GetAll lists (table PostCount in articles.sql). Name is
-- the month ('MM-yyyy'); Type is the site whose count changes (the row's Type and SiteID).
-- Update adds a post to the month, making its row when there is none.
CREATE PROCEDURE Melnovel_PostCount_Update(IN Name VARCHAR(10), IN Type INT)
BEGIN
  IF EXISTS (SELECT 1 FROM PostCount p WHERE p.Name = Name AND p.Type = Type) THEN
    UPDATE PostCount p SET p.value = p.value + 1 WHERE p.Name = Name AND p.Type = Type;
  ELSE
    INSERT INTO PostCount (Name, Type, value, SiteID) VALUES (Name, Type, 1, Type);
  END IF;
END //

-- Takes a post from the month; a month left with no posts drops out of the archive.
CREATE PROCEDURE Melnovel_PostCount_Substract(IN Name VARCHAR(10), IN Type INT)
BEGIN
  UPDATE PostCount p SET p.value = p.value - 1 WHERE p.Name = Name AND p.Type = Type;
  DELETE FROM PostCount WHERE PostCount.Name = Name AND PostCount.Type = Type AND PostCount.value <= 0;
END //

-- The site's articles released in the month Month of year Year, in the site's time (ReleaseDate
-- plus TimeLine hours, as the pages show it), newest first. ReleaseDate comes back as stored.
CREATE PROCEDURE Melnovel_Article_Archive(IN Year VARCHAR(10), IN Month VARCHAR(10), IN SiteID INT,
    IN TimeLine INT)
BEGIN
  SELECT a.ArticlesID, a.Title, a.Abstract, a.TitleNone, a.CreatedDate, a.ReleaseDate, a.Approved,
      a.ArticlePath, a.PostVisible, a.ViewCount, IFNULL(u.UserName, '') AS UserName, a.IsMedia,
      a.IsPicture, a.ImagePath,
      (SELECT COUNT(*) FROM Comment c WHERE c.ArticleID = a.ArticlesID) AS TotalComment
    FROM Article a LEFT JOIN Melnovel_tblUser u ON u.ID = a.UserID
    WHERE a.SiteID = SiteID
      AND YEAR(a.ReleaseDate + INTERVAL IFNULL(TimeLine, 0) HOUR) = CAST(Year AS SIGNED)
      AND MONTH(a.ReleaseDate + INTERVAL IFNULL(TimeLine, 0) HOUR) = CAST(Month AS SIGNED)
    ORDER BY a.ReleaseDate DESC, a.ArticlesID DESC;
END //

-- The site's published pages, newest first.
CREATE PROCEDURE Melnovel_GetAllPage(IN SiteID INT)
BEGIN
  SELECT p.PageID, p.PageTitle, p.ReleaseDate, p.PagePath, p.PostVisible, p.ViewCount,
      IFNULL(u.UserName, '') AS UserName,
      (SELECT COUNT(*) FROM Comment c WHERE c.PageID = p.PageID) AS TotalComment
    FROM Page p LEFT JOIN Melnovel_tblUser u ON u.ID = p.PostBy
    WHERE p.SiteID = SiteID AND p.Status = 1
    ORDER BY p.ReleaseDate DESC, p.CreatedDate DESC;
END //

DELIMITER ;
