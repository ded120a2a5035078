-- 例の商品テーブル: SQL Server の代役がデータベースを作るときに実行する
CREATE TABLE Product (Code NVARCHAR(10) PRIMARY KEY, Name NVARCHAR(50), Price DECIMAL(10,0));
INSERT INTO Product VALUES ('A001', 'りんご', 120);
INSERT INTO Product VALUES ('A002', 'みかん', 80);
INSERT INTO Product VALUES ('B001', 'ぶどう', 300);
