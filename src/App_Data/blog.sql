CREATE TABLE tblBlog (
    BlogID INTEGER PRIMARY KEY AUTOINCREMENT,
    Title TEXT,
    Description TEXT,
    EntryDateTime DATETIME DEFAULT (datetime('now', 'localtime'))
);
CREATE TABLE tblCategories (
    CategoryID INTEGER PRIMARY KEY AUTOINCREMENT,
    CategoryName TEXT
);
CREATE TABLE tblBlogCatLinks (
    BlogID INTEGER,
    CategoryID INTEGER
);
INSERT INTO tblCategories (CategoryName) VALUES ('日記'), ('技術'), ('ニュース'), ('旅行');
