-- The mail database, B_db\B6ProMailDB.mdb, for select number 0: the sender accounts and the
-- mail folder that each sent mail is recorded in.
CREATE TABLE メールアカウントマスタ (番号 INT DEFAULT 0, 名前 TEXT, Email TEXT, SMTP TEXT, SMTPポート番号 INT DEFAULT 0, SMTP認証 INT DEFAULT 0,
  POP3 TEXT, アカウント名 TEXT, SMTP認証アカウント TEXT, タイムアウト INT DEFAULT 0);
CREATE TABLE メールフォルダ (GOID TEXT, 顧客番号 INT DEFAULT 0, フラグ INT DEFAULT 0, 重要度 INT DEFAULT 0, 受信日 TEXT, 受信時間 TEXT, 件名 TEXT, 差出人 TEXT,
  アドレス TEXT, 添付ファイル数 INT DEFAULT 0, 保存フォルダ TEXT, アカウントID INT DEFAULT 0, 担当ID INT DEFAULT 0, 分類 INT DEFAULT 0, PIN BOOLEAN DEFAULT 0);
