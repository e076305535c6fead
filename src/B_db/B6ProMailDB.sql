-- The mail database, B_db\B6ProMailDB.mdb, for select number 0: the sender accounts and the
-- mail folder that each sent mail is recorded in.
CREATE TABLE メールアカウントマスタ (番号 INT, 名前 TEXT, Email TEXT, SMTP TEXT, SMTPポート番号 INT, SMTP認証 INT,
  POP3 TEXT, アカウント名 TEXT, SMTP認証アカウント TEXT, タイムアウト INT);
CREATE TABLE メールフォルダ (GOID TEXT, 顧客番号 INT, フラグ INT, 重要度 INT, 受信日 TEXT, 受信時間 TEXT, 件名 TEXT, 差出人 TEXT,
  アドレス TEXT, 添付ファイル数 INT, 保存フォルダ TEXT, アカウントID INT, 担当ID INT, 分類 INT, PIN BOOLEAN DEFAULT 0);
