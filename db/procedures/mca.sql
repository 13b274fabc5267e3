-- The mca_* routines of the terminal messages (part 015), the same texts as its CheckQueries.Create*.
DELIMITER //
CREATE FUNCTION mca_ExtractDate(Value DATETIME) RETURNS DATE DETERMINISTIC RETURN DATE(Value) //
CREATE FUNCTION mca_ExtractTime(Value DATETIME) RETURNS TIME DETERMINISTIC RETURN TIME(Value) //
CREATE FUNCTION mca_InTimeInterval(Value DATETIME, IntervalStart DATETIME, IntervalEnd DATETIME) RETURNS BOOLEAN DETERMINISTIC RETURN Value BETWEEN IntervalStart AND IntervalEnd //
CREATE FUNCTION mca_IsOverlap(Start1 DATETIME, End1 DATETIME, Start2 DATETIME, End2 DATETIME) RETURNS BOOLEAN DETERMINISTIC RETURN mca_InTimeInterval(Start1, Start2, End2) OR mca_InTimeInterval(Start2, Start1, End1) //
CREATE FUNCTION mca_CheckDateTime(Start1 DATETIME, End1 DATETIME, UseTime1 BOOLEAN, Start2 DATETIME, End2 DATETIME, UseTime2 BOOLEAN) RETURNS BOOLEAN DETERMINISTIC RETURN mca_IsOverlap(mca_ExtractDate(Start1), mca_ExtractDate(End1), mca_ExtractDate(Start2), mca_ExtractDate(End2)) AND (NOT UseTime1 OR NOT UseTime2 OR mca_IsOverlap(mca_ExtractTime(Start1), mca_ExtractTime(End1), mca_ExtractTime(Start2), mca_ExtractTime(End2))) //
CREATE PROCEDURE mca_CheckNewMessage(p_StartDate DATETIME, p_EndDate DATETIME, p_Type INT, p_Receiver INT, p_RecordID INT) SELECT COUNT(*) FROM Msgs WHERE Type DIV 100 = p_Type DIV 100 AND Type MOD 100 <> 0 AND Receiver = p_Receiver AND RecordID <> p_RecordID AND mca_CheckDateTime(StartDate, EndDate, Type MOD 100 = 1, p_StartDate, p_EndDate, p_Type MOD 100 = 1) //
CREATE PROCEDURE mca_Insert(p_MsgText NVARCHAR(255), p_StartDate DATETIME, p_EndDate DATETIME, p_Type INT, p_Receiver INT) BEGIN INSERT INTO Msgs (MsgText, StartDate, EndDate, Type, Receiver) VALUES (p_MsgText, p_StartDate, p_EndDate, p_Type, p_Receiver); SELECT LAST_INSERT_ID(); END //
CREATE PROCEDURE mca_InsertDefault(p_MsgText NVARCHAR(255), p_Type INT) BEGIN INSERT INTO Msgs (MsgText, Type) VALUES (p_MsgText, p_Type); SELECT LAST_INSERT_ID(); END //
CREATE PROCEDURE mca_Update(p_MsgText NVARCHAR(255), p_StartDate DATETIME, p_EndDate DATETIME, p_Type INT, p_Receiver INT, p_RecordID INT) UPDATE Msgs SET MsgText = p_MsgText, StartDate = p_StartDate, EndDate = p_EndDate, Type = p_Type, Receiver = p_Receiver WHERE RecordID = p_RecordID //
CREATE PROCEDURE mca_UpdateDefault(p_MsgText NVARCHAR(255), p_RecordID INT) UPDATE Msgs SET MsgText = p_MsgText WHERE RecordID = p_RecordID //
DELIMITER ;
