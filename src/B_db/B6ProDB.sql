-- The main database, B_db\B6ProDB.mdb, for select number 0: the tables and columns that
-- AutoSender reads and writes. Yes/no columns are BOOLEAN DEFAULT 0 and dates TEXT.
CREATE TABLE 雛形署名マスタ (番号 INT, 切替フラグ INT, 携帯フラグ INT, 動作 INT, 規定 BOOLEAN DEFAULT 0, 件名 TEXT, 本体 TEXT);
CREATE TABLE 雛形説明マスタ (情報 INT, 携帯フラグ INT, 表示 BOOLEAN DEFAULT 0, 説明 TEXT, 表示順 INT);
CREATE TABLE 選択送信リスト (顧客番号 INT, 物件番号 INT, 希望番号 INT, カテゴリ INT);
CREATE TABLE 顧客マスタ (顧客番号 INT PRIMARY KEY, 顧客コード TEXT, 氏名 TEXT,
  Email TEXT, Email送信 BOOLEAN DEFAULT 0, Email2 TEXT, Email送信2 BOOLEAN DEFAULT 0, Email3 TEXT, Email送信3 BOOLEAN DEFAULT 0,
  携帯Email TEXT, 携帯送信 BOOLEAN DEFAULT 0, 携帯Email2 TEXT, 携帯送信2 BOOLEAN DEFAULT 0, 携帯Email3 TEXT, 携帯送信3 BOOLEAN DEFAULT 0,
  担当者 TEXT, 勤務先 TEXT, 部署名 TEXT, 役職 TEXT, 接客履歴 TEXT, 登録日 TEXT, 売約日 TEXT, 成約日 TEXT,
  最終メール送信日 TEXT, 最終帯送信日 TEXT, 最終図面送信日 TEXT, 最終原紙送信日 TEXT, 最終間取送信日 TEXT,
  最終写真送信日 TEXT, 最終地図送信日 TEXT, 最終FAX送信日 TEXT);
CREATE TABLE B_顧客希望管理 (顧客番号 INT, 希望番号 INT, 物件種別 INT, 物件種目 TEXT, 価格min DOUBLE, 価格max DOUBLE,
  部屋数min INT, 間取min TEXT, 部屋数max INT, 間取max TEXT, 面積min DOUBLE, 面積max DOUBLE,
  建物面積min DOUBLE, 建物面積max DOUBLE, 沿線番号 INT, 駅番号min INT, 駅番号max INT, 築年月min TEXT, 築年月max TEXT,
  バス TEXT, 徒歩max INT, 住所 TEXT, 小学校区 TEXT, 中学校区 TEXT);
CREATE TABLE B_種別マスタ (種別番号 INT, 種別 TEXT);
CREATE TABLE 沿線マスタ (沿線番号 INT, 沿線名 TEXT, 表示順位 INT);
CREATE TABLE 駅名マスタ (沿線番号 INT, 駅名 TEXT, 表示順位 INT);
CREATE TABLE B_物件 (物件番号 INT PRIMARY KEY, 物件コード TEXT, 物件分類 INT, 種別 INT, 種目 TEXT, 物件名 TEXT,
  郵便番号 TEXT, 住所1 TEXT, 住所2 TEXT, 価格 DOUBLE, 坪単価 DOUBLE, 年間収入 DOUBLE, 利回り DOUBLE, 手数料 TEXT, 手数料単位 TEXT,
  管理費 DOUBLE, 修繕積立費 DOUBLE, 借地料 DOUBLE, 駐車場月額 DOUBLE, 土地面積 DOUBLE, 建物面積 DOUBLE, 私道面積 DOUBLE,
  バルコニ面積 DOUBLE, 建ぺい率1 DOUBLE, 容積率1 DOUBLE, 建ぺい率2 DOUBLE, 容積率2 DOUBLE, 部屋数 INT, 間取 TEXT, 間取予備 TEXT,
  地上階 INT, 地下階 INT, 階建 INT, 棟総戸数 INT, 和暦築年月 TEXT, 西暦築年月 TEXT, 引渡時期 TEXT, 引渡年月 TEXT,
  借地期間年 INT, 借地期間月 INT, 借地期限年 INT, 借地期限月 INT, 徒歩 INT, 車 INT, バス INT, 徒歩2 INT, 車2 INT, バス2 INT,
  徒歩3 INT, 車3 INT, バス3 INT, バス停種別 TEXT, バス停名 TEXT, バス停手段 TEXT, バス停時間 INT, 最寄施設距離 INT,
  小学校区 TEXT, 小学校距離 INT, 中学校区 TEXT, 中学校距離 INT, 地番 BOOLEAN DEFAULT 0, 広告可 BOOLEAN DEFAULT 0, HP公開 BOOLEAN DEFAULT 0, 公開オプション INT,
  評価点 DOUBLE, 特色 TEXT, Webコメント TEXT, 携帯Webコメント TEXT, 確認予定日 TEXT, 確認日 TEXT, 登録日 TEXT,
  元付業者No INT, 客付業者No INT);
CREATE TABLE Q_元付業者 (元付業者番号 INT, 元付業者名 TEXT, 元付業者Tel TEXT, 元付業者Fax TEXT, 元付業者Email TEXT, 元付業者URL TEXT);
CREATE TABLE Q_客付業者 (客付業者番号 INT, 客付業者名 TEXT, 客付業者Tel TEXT, 客付業者Fax TEXT, 客付業者Email TEXT, 客付業者URL TEXT);
CREATE TABLE Q_諸費用1 (諸費用物件番号1 INT, 諸費用名1 TEXT, 諸費用額1 INT);
CREATE TABLE Q_諸費用2 (諸費用物件番号2 INT, 諸費用名2 TEXT, 諸費用額2 INT);
CREATE TABLE Q_諸費用3 (諸費用物件番号3 INT, 諸費用名3 TEXT, 諸費用額3 INT);
CREATE TABLE Q_諸費用4 (諸費用物件番号4 INT, 諸費用名4 TEXT, 諸費用額4 INT);
CREATE TABLE Q_接道1 (接道物件番号1 INT, 接道種別1 TEXT, 位置指定1 TEXT, 接道方向1 TEXT, 幅員1 DOUBLE, 接面1 DOUBLE);
CREATE TABLE Q_接道2 (接道物件番号2 INT, 接道種別2 TEXT, 位置指定2 TEXT, 接道方向2 TEXT, 幅員2 DOUBLE, 接面2 DOUBLE);
CREATE TABLE Q_接道3 (接道物件番号3 INT, 接道種別3 TEXT, 位置指定3 TEXT, 接道方向3 TEXT, 幅員3 DOUBLE, 接面3 DOUBLE);
CREATE TABLE Q_接道4 (接道物件番号4 INT, 接道種別4 TEXT, 位置指定4 TEXT, 接道方向4 TEXT, 幅員4 DOUBLE, 接面4 DOUBLE);
CREATE TABLE 価格履歴マスタ (ID INTEGER PRIMARY KEY AUTOINCREMENT, 物件No INT, 金額変更前 TEXT, 単位 TEXT);
CREATE TABLE 送信済みリスト (顧客番号 INT, 顧客コード TEXT, 氏名 TEXT, 物件番号 INT, 物件コード TEXT, 種目 TEXT, 物件名 TEXT,
  希望番号 INT, 物件種別 INT, 住所 TEXT, 面積 TEXT, 建物面積 TEXT, 価格 TEXT, 業者名 TEXT, 業者Tel TEXT, 特色 TEXT, ランク TEXT,
  案内 BOOLEAN DEFAULT 0, 帯送信 TEXT, 和暦築年月 TEXT, 西暦築年月 TEXT, 小学校区 TEXT, 中学校区 TEXT, 成約済送信 BOOLEAN DEFAULT 0,
  商談中送信 BOOLEAN DEFAULT 0, 売止め送信 BOOLEAN DEFAULT 0, 価格変更送信回数 INT, 価格変更Flg BOOLEAN DEFAULT 0);
CREATE TABLE 固定キーマスタ (固定キー TEXT, モード INT, 固定キー定義 TEXT);
CREATE TABLE アクションマスタ (アクションNo INT, 表示色 INT, アクション名 TEXT);
CREATE TABLE ルールマスタ (ルールNo INT, ルール名 TEXT, 種別 INT, 指定曜日 TEXT, 指定日 INT, 固定条件 TEXT, 対象SQL TEXT,
  指定時間 TEXT, アクションNo INT, メモ TEXT);
CREATE TABLE スケジュールマスタ (顧客番号 INT, ルールNo INT, スケジュールNo INT, スケジュール名 TEXT, 予定日 TEXT, 対応日 TEXT,
  指定時間 TEXT, アクションNo INT, メモ TEXT, 送信物件番号 TEXT);
CREATE TABLE シナリオマスタ (シナリオID INT, シナリオ名 TEXT, 配信フラグ BOOLEAN DEFAULT 0, 重複登録 BOOLEAN DEFAULT 0, 削除フラグ BOOLEAN DEFAULT 0, 分割番号 INT);
CREATE TABLE ルールシナリオ (ルールNo INT, シナリオID INT, 開始時期 INT);
CREATE TABLE ステップマスタ (シナリオID INT, ステップNo INT, 間隔 INT, 間隔単位 INT, 配信時間 INT, 削除フラグ BOOLEAN DEFAULT 0);
CREATE TABLE 配信顧客リスト (顧客リストID INTEGER PRIMARY KEY AUTOINCREMENT, 顧客番号 INT, シナリオID INT, 登録日時 TEXT,
  開始日時 TEXT, 登録フラグ INT, ルールNo INT, 配信フラグ INT, 削除フラグ BOOLEAN DEFAULT 0, メモ TEXT, 分割番号 INT, 更新日時 TEXT, 更新者 TEXT);
CREATE TABLE 配信予定リスト (顧客リストID INT, シリアルNo INT, ステップNo INT, 送信日時 TEXT, 送信済フラグ BOOLEAN DEFAULT 0, 分割番号 INT,
  更新日時 TEXT, 更新者 TEXT);
