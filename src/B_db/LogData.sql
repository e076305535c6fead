-- The monthly log, B_log\B_2000-yyyyMM.log, that the main program makes each month.
CREATE TABLE LogData ([Date] TEXT, [User] TEXT, [Action] TEXT, Func01 TEXT, Func02 TEXT, Func03 TEXT, Func04 TEXT,
  Func05 TEXT, Func06 TEXT, Func07 TEXT, Func08 TEXT, Func09 TEXT, Func10 TEXT);
