-- Sample rows for the example site (site 1): a user, two categories and two articles.
INSERT INTO Melnovel_tblUser (UserName, Password, Email, SiteID) VALUES ('lan', 'secret', 'lan@example.org', 1);
INSERT INTO ArticleCategory (Title, TitleNone, Description, SubCat, CatIndex, SiteID) VALUES
  ('News', 'News', 'Site news', 0, 1, 1),
  ('Travel', 'Travel', 'Trips and places', 0, 2, 1);
INSERT INTO Article (Title, TitleNone, Abstract, Approved, CommentsEnabled, IsTopPage, ReleaseDate, CreatedDate,
    ExpireDate, ImagePath, ArticlePassword, PostVisible, ArticlePath, UserID, SiteID) VALUES
  ('The blog is open', 'The-blog-is-open', 'First post of the example site', 1, 1, 1, NOW(), NOW(),
    '2100-01-01', '', '', 1, '/News/The-blog-is-open.aspx', 1, 1),
  ('A week by the sea', 'A-week-by-the-sea', 'Notes from a trip', 1, 1, 1, NOW(), NOW(),
    '2100-01-01', '', '', 1, '/Travel/A-week-by-the-sea.aspx', 1, 1);
INSERT INTO TempArticleCat (CatID, ArticleID) VALUES (1, 1), (2, 2);
