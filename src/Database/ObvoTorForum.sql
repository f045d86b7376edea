-- =====================================================================================
-- ObvoTorForum.sql -- schema and seed data of the whole ObvoTor forum (front and admin).
--
-- Run once into an empty database (batches are split on GO lines). Written in the small
-- T-SQL subset that the SQL Server stand-in (stubs/SqlServer) translates to SQLite:
-- CREATE TABLE / CREATE INDEX / one-row INSERT ... VALUES with N'..' literals.
-- No procedures, triggers, views, IF or variables.
--
-- Conventions
--   * Text columns are NOT NULL DEFAULT '' : the pages assign them to String.
--   * Passwords and password answers are lowercase 32-hex MD5 of the UTF-8 text.
--   * Dates are datetime, DEFAULT getdate().
--   * UserClass.ClassSetting: 21 comma separated positions (see Admin_UserClass.aspx.vb):
--       0 view user info, 1 view new topics, 2 view digest, 3 new topic, 4 reply own topic,
--       5 reply others' topics, 6 upload, 7 new vote, 8 vote, 9 edit own post,
--       10 send message, 11 max recipients, 12 max size of one message (bytes),
--       13 max size of the message box, 14 delete, 15 move, 16 top, 17 all-top,
--       18 edit others' posts, 19 digest, 20 lock.
--     Classes 1 管理员, 2 超级版主, 3 版主, 4 注册会员 (new members), 5 游客 (guests) are
--     system classes (never deleted).  UserGrade 1-3 are system grades.
--   * Board: ParentID 0 = category; BoardType 1 = authenticated board (members listed by
--     Admin_AddBoardUser), 0 = normal; ClassID = user class chosen on Admin_BoardClassSetting;
--     BoardSetting comma list:
--       0 locked (0/1), 1 reserved (0), 2 max title length (bytes), 3 max content length (bytes).
--   * BBSTopic columns 0..15 are in the order of the topic rows the pages read:
--       0 ID, 1 BoardID, 2 Title, 3 UserName, 4 PostTime, 5 Hits, 6 ReplyNum, 7 UserID, 8 IP,
--       9 State (0 normal, 1 digest, 2 top, 3 all-top, 4 locked), 10 IsVote, 11 VoteNum,
--       12 LastReplyUser, 13 LastReplyTime, 14 TitleStyle "colour|bold", 15 Icon ('' = none).
--     IsTop 0/1 top/2 all-top, IsDigest, IsLock are the flags; State is the shown one
--     (locked 4 > all-top 3 > top 2 > digest 1 > 0), set again after each change.
--   * BBSReply holds every post, the first post of a topic too (IsTopic = 1).
--   * SystemLog.LogType: 1 = front board management (TopicSet), 2 = admin centre
--     (Admin_InsertLog).  Columns 0 ID, 1 LogContent, 2 AddTime, 3 BoardID, 4 UserName,
--     5 LogType, 6 LogIP.
--   * UserMessage: isDeleted = deleted by the receiver, MISDELETED = deleted by the sender.
--   * SiteInfo: key/value settings read by Pubsql.GetSiteInfo(InfoName).
-- =====================================================================================

CREATE TABLE [Admin] (
  [ID] int IDENTITY(1,1) PRIMARY KEY,
  [AdminName] nvarchar(50) NOT NULL DEFAULT '',
  [Password] nvarchar(32) NOT NULL DEFAULT '',
  [Authority] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [SysConfig] (
  [ID] int IDENTITY(1,1) PRIMARY KEY,
  [BBSName] nvarchar(100) NOT NULL DEFAULT '',
  [BBSLogo] nvarchar(255) NOT NULL DEFAULT '',
  [Copyright] nvarchar(255) NOT NULL DEFAULT '',
  [BBSUrl] nvarchar(255) NOT NULL DEFAULT '',
  [IsOpen] int NOT NULL DEFAULT 1,
  [BadWords] ntext NOT NULL DEFAULT '',
  [MainTemplateID] int NOT NULL DEFAULT 1,
  [MaxOnline] int NOT NULL DEFAULT 0,
  [MaxOnlineTime] datetime DEFAULT getdate()
)
GO

CREATE TABLE [SiteInfo] (
  [ID] int IDENTITY(1,1) PRIMARY KEY,
  [InfoName] nvarchar(50) NOT NULL DEFAULT '',
  [InfoValue] nvarchar(255) NOT NULL DEFAULT '',
  [Remark] nvarchar(255) NOT NULL DEFAULT ''
)
GO
CREATE INDEX [IX_SiteInfo_InfoName] ON [SiteInfo] ([InfoName])
GO

CREATE TABLE [Template] (
  [ID] int IDENTITY(1,1) PRIMARY KEY,
  [TemplateName] nvarchar(50) NOT NULL DEFAULT '',
  [Main] ntext NOT NULL DEFAULT '',
  [Index] ntext NOT NULL DEFAULT '',
  [BBSCount] ntext NOT NULL DEFAULT '',
  [Login] ntext NOT NULL DEFAULT '',
  [Register] ntext NOT NULL DEFAULT '',
  [BBSList] ntext NOT NULL DEFAULT '',
  [Post] ntext NOT NULL DEFAULT '',
  [Search] ntext NOT NULL DEFAULT '',
  [Result] ntext NOT NULL DEFAULT '',
  [TopicSet] ntext NOT NULL DEFAULT '',
  [UserInfo] ntext NOT NULL DEFAULT '',
  [UserModify] ntext NOT NULL DEFAULT '',
  [GetPass] ntext NOT NULL DEFAULT '',
  [Config] ntext NOT NULL DEFAULT '',
  [FAQ] ntext NOT NULL DEFAULT '',
  [Message] ntext NOT NULL DEFAULT '',
  [FavList] ntext NOT NULL DEFAULT '',
  [UserList] ntext NOT NULL DEFAULT '',
  [BBSDisp] ntext NOT NULL DEFAULT ''
)
GO

CREATE TABLE [UserClass] (
  [ClassID] int IDENTITY(1,1) PRIMARY KEY,
  [ClassName] nvarchar(50) NOT NULL DEFAULT '',
  [ClassSetting] nvarchar(255) NOT NULL DEFAULT ''
)
GO

CREATE TABLE [UserGrade] (
  [GradeID] int IDENTITY(1,1) PRIMARY KEY,
  [GradeName] nvarchar(50) NOT NULL DEFAULT '',
  [GradeNum] int NOT NULL DEFAULT 0,
  [GradePic] nvarchar(100) NOT NULL DEFAULT '',
  [MinPosts] int NOT NULL DEFAULT 0,
  [ClassID] int NOT NULL DEFAULT 4
)
GO

CREATE TABLE [UserData] (
  [UserID] int IDENTITY(1,1) PRIMARY KEY,
  [UserName] nvarchar(50) NOT NULL DEFAULT '',
  [Password] nvarchar(32) NOT NULL DEFAULT '',
  [Question] nvarchar(100) NOT NULL DEFAULT '',
  [Answer] nvarchar(32) NOT NULL DEFAULT '',
  [ClassID] int NOT NULL DEFAULT 4,
  [GradeID] int NOT NULL DEFAULT 1,
  [Sex] nvarchar(10) NOT NULL DEFAULT '',
  [Email] nvarchar(100) NOT NULL DEFAULT '',
  [HomePage] nvarchar(255) NOT NULL DEFAULT '',
  [OICQ] nvarchar(50) NOT NULL DEFAULT '',
  [ICQ] nvarchar(50) NOT NULL DEFAULT '',
  [MSN] nvarchar(100) NOT NULL DEFAULT '',
  [City] nvarchar(100) NOT NULL DEFAULT '',
  [HeadFile] nvarchar(255) NOT NULL DEFAULT '',
  [HeadWidth] int NOT NULL DEFAULT 0,
  [HeadHeight] int NOT NULL DEFAULT 0,
  [Sign] ntext NOT NULL DEFAULT '',
  [Birthday] nvarchar(20) NOT NULL DEFAULT '',
  [RegistTime] datetime DEFAULT getdate(),
  [RegistIP] nvarchar(50) NOT NULL DEFAULT '',
  [LastLoginTime] datetime DEFAULT getdate(),
  [LastLoginIP] nvarchar(50) NOT NULL DEFAULT '',
  [LoginTimes] int NOT NULL DEFAULT 0,
  [TopicNum] int NOT NULL DEFAULT 0,
  [PostNum] int NOT NULL DEFAULT 0,
  [DigestNum] int NOT NULL DEFAULT 0,
  [DeletedNum] int NOT NULL DEFAULT 0,
  [Moneys] int NOT NULL DEFAULT 0,
  [Points] int NOT NULL DEFAULT 0,
  [Charm] int NOT NULL DEFAULT 0,
  [Remark] nvarchar(255) NOT NULL DEFAULT '',
  [MessageCount] int NOT NULL DEFAULT 0,
  [UserStatus] int NOT NULL DEFAULT 0,
  [user_type] int NOT NULL DEFAULT 0
)
GO
CREATE INDEX [IX_UserData_UserName] ON [UserData] ([UserName])
GO
CREATE INDEX [IX_UserData_ClassID] ON [UserData] ([ClassID])
GO

CREATE TABLE [Board] (
  [BoardID] int IDENTITY(1,1) PRIMARY KEY,
  [BoardName] nvarchar(100) NOT NULL DEFAULT '',
  [ParentID] int NOT NULL DEFAULT 0,
  [BoardType] int NOT NULL DEFAULT 0,
  [ClassID] int NOT NULL DEFAULT 5,
  [Introduce] ntext NOT NULL DEFAULT '',
  [BoardImg] nvarchar(255) NOT NULL DEFAULT '',
  [Manager] nvarchar(255) NOT NULL DEFAULT '',
  [BoardUser] ntext NOT NULL DEFAULT '',
  [BoardSetting] nvarchar(255) NOT NULL DEFAULT '0,0,100,50000',
  [OrderID] int NOT NULL DEFAULT 0
)
GO
CREATE INDEX [IX_Board_ParentID] ON [Board] ([ParentID])
GO

CREATE TABLE [BBSTopic] (
  [ID] int IDENTITY(1,1) PRIMARY KEY,
  [BoardID] int NOT NULL DEFAULT 0,
  [Title] nvarchar(255) NOT NULL DEFAULT '',
  [UserName] nvarchar(50) NOT NULL DEFAULT '',
  [PostTime] datetime DEFAULT getdate(),
  [Hits] int NOT NULL DEFAULT 0,
  [ReplyNum] int NOT NULL DEFAULT 0,
  [UserID] int NOT NULL DEFAULT 0,
  [IP] nvarchar(50) NOT NULL DEFAULT '',
  [State] int NOT NULL DEFAULT 0,
  [IsVote] int NOT NULL DEFAULT 0,
  [VoteNum] int NOT NULL DEFAULT 0,
  [LastReplyUser] nvarchar(50) NOT NULL DEFAULT '',
  [LastReplyTime] datetime DEFAULT getdate(),
  [TitleStyle] nvarchar(50) NOT NULL DEFAULT '|',
  [Icon] nvarchar(100) NOT NULL DEFAULT '',
  [IsDigest] int NOT NULL DEFAULT 0,
  [IsLock] int NOT NULL DEFAULT 0,
  [IsTop] int NOT NULL DEFAULT 0,
  [Length] int NOT NULL DEFAULT 0
)
GO
CREATE INDEX [IX_BBSTopic_BoardID] ON [BBSTopic] ([BoardID])
GO
CREATE INDEX [IX_BBSTopic_LastReplyTime] ON [BBSTopic] ([LastReplyTime])
GO

CREATE TABLE [BBSReply] (
  [ID] int IDENTITY(1,1) PRIMARY KEY,
  [TopicID] int NOT NULL DEFAULT 0,
  [BoardID] int NOT NULL DEFAULT 0,
  [Title] nvarchar(255) NOT NULL DEFAULT '',
  [Content] ntext NOT NULL DEFAULT '',
  [UserID] int NOT NULL DEFAULT 0,
  [UserName] nvarchar(50) NOT NULL DEFAULT '',
  [PostTime] datetime DEFAULT getdate(),
  [IP] nvarchar(50) NOT NULL DEFAULT '',
  [Length] int NOT NULL DEFAULT 0,
  [Icon] nvarchar(100) NOT NULL DEFAULT '',
  [ShowSign] int NOT NULL DEFAULT 1,
  [IsTopic] int NOT NULL DEFAULT 0,
  [EditUser] nvarchar(50) NOT NULL DEFAULT '',
  [EditTime] datetime
)
GO
CREATE INDEX [IX_BBSReply_TopicID] ON [BBSReply] ([TopicID])
GO
CREATE INDEX [IX_BBSReply_PostTime] ON [BBSReply] ([PostTime])
GO

CREATE TABLE [BBSVote] (
  [ID] int IDENTITY(1,1) PRIMARY KEY,
  [TopicID] int NOT NULL DEFAULT 0,
  [VoteItem] ntext NOT NULL DEFAULT '',
  [VoteNums] nvarchar(500) NOT NULL DEFAULT '',
  [VoteType] int NOT NULL DEFAULT 0,
  [VoteCount] int NOT NULL DEFAULT 0,
  [AddTime] datetime DEFAULT getdate()
)
GO
CREATE INDEX [IX_BBSVote_TopicID] ON [BBSVote] ([TopicID])
GO

CREATE TABLE [BBSVoteUser] (
  [ID] int IDENTITY(1,1) PRIMARY KEY,
  [TopicID] int NOT NULL DEFAULT 0,
  [UserName] nvarchar(50) NOT NULL DEFAULT '',
  [VoteOption] nvarchar(100) NOT NULL DEFAULT '',
  [VoteTime] datetime DEFAULT getdate()
)
GO
CREATE INDEX [IX_BBSVoteUser_TopicID] ON [BBSVoteUser] ([TopicID])
GO

CREATE TABLE [FavList] (
  [FavID] int IDENTITY(1,1) PRIMARY KEY,
  [UserName] nvarchar(50) NOT NULL DEFAULT '',
  [BoardID] int NOT NULL DEFAULT 0,
  [TopicID] int NOT NULL DEFAULT 0,
  [Title] nvarchar(255) NOT NULL DEFAULT '',
  [AddTime] datetime DEFAULT getdate()
)
GO
CREATE INDEX [IX_FavList_UserName] ON [FavList] ([UserName])
GO

CREATE TABLE [UserMessage] (
  [ID] int IDENTITY(1,1) PRIMARY KEY,
  [SendFrom] nvarchar(50) NOT NULL DEFAULT '',
  [SendTo] nvarchar(50) NOT NULL DEFAULT '',
  [Title] nvarchar(255) NOT NULL DEFAULT '',
  [Content] ntext NOT NULL DEFAULT '',
  [SendTime] datetime DEFAULT getdate(),
  [MessageSize] int NOT NULL DEFAULT 0,
  [ReadYN] int NOT NULL DEFAULT 0,
  [isDeleted] int NOT NULL DEFAULT 0,
  [IP] nvarchar(50) NOT NULL DEFAULT '',
  [MISDELETED] int NOT NULL DEFAULT 0
)
GO
CREATE INDEX [IX_UserMessage_SendTo] ON [UserMessage] ([SendTo])
GO
CREATE INDEX [IX_UserMessage_SendFrom] ON [UserMessage] ([SendFrom])
GO

CREATE TABLE [SysOnlineUser] (
  [ID] int IDENTITY(1,1) PRIMARY KEY,
  [UserName] nvarchar(50) NOT NULL DEFAULT '',
  [Action] nvarchar(255) NOT NULL DEFAULT '',
  [ShowName] nvarchar(50) NOT NULL DEFAULT '',
  [BoardID] int NOT NULL DEFAULT 0,
  [Stats] nvarchar(255) NOT NULL DEFAULT '',
  [ActionURL] nvarchar(500) NOT NULL DEFAULT '',
  [UserGroupID] int NOT NULL DEFAULT 5,
  [UserIP] nvarchar(50) NOT NULL DEFAULT '',
  [ClassID] int NOT NULL DEFAULT 5,
  [UserID] int NOT NULL DEFAULT 0,
  [CookiesID] nvarchar(100) NOT NULL DEFAULT '',
  [StartTime] datetime DEFAULT getdate(),
  [LastTime] datetime DEFAULT getdate()
)
GO
CREATE INDEX [IX_SysOnlineUser_CookiesID] ON [SysOnlineUser] ([CookiesID])
GO

CREATE TABLE [Link] (
  [ID] int NOT NULL DEFAULT 0,
  [LinkName] nvarchar(100) NOT NULL DEFAULT '',
  [LinkURL] nvarchar(255) NOT NULL DEFAULT '',
  [Logo] nvarchar(255) NOT NULL DEFAULT '',
  [Introduce] nvarchar(255) NOT NULL DEFAULT ''
)
GO
CREATE INDEX [IX_Link_ID] ON [Link] ([ID])
GO

CREATE TABLE [SystemLog] (
  [ID] int IDENTITY(1,1) PRIMARY KEY,
  [LogContent] ntext NOT NULL DEFAULT '',
  [AddTime] datetime DEFAULT getdate(),
  [BoardID] int NOT NULL DEFAULT 0,
  [UserName] nvarchar(50) NOT NULL DEFAULT '',
  [LogType] int NOT NULL DEFAULT 1,
  [LogIP] nvarchar(50) NOT NULL DEFAULT ''
)
GO
CREATE INDEX [IX_SystemLog_LogType] ON [SystemLog] ([LogType])
GO

-- ===================================== seed =========================================

INSERT INTO [UserClass] ([ClassName], [ClassSetting]) VALUES (N'管理员', N'1,1,1,1,1,1,1,1,1,1,1,20,16000,100000,1,1,1,1,1,1,1')
GO
INSERT INTO [UserClass] ([ClassName], [ClassSetting]) VALUES (N'超级版主', N'1,1,1,1,1,1,1,1,1,1,1,10,16000,100000,1,1,1,1,1,1,1')
GO
INSERT INTO [UserClass] ([ClassName], [ClassSetting]) VALUES (N'版主', N'1,1,1,1,1,1,1,1,1,1,1,5,8000,50000,1,1,1,0,1,1,1')
GO
INSERT INTO [UserClass] ([ClassName], [ClassSetting]) VALUES (N'注册会员', N'1,1,1,1,1,1,1,1,1,1,1,3,4000,50000,0,0,0,0,0,0,0')
GO
INSERT INTO [UserClass] ([ClassName], [ClassSetting]) VALUES (N'游客', N'0,1,1,0,0,0,0,0,0,0,0,0,0,0,0,0,0,0,0,0,0')
GO

INSERT INTO [UserGrade] ([GradeName], [GradeNum], [GradePic], [MinPosts], [ClassID]) VALUES (N'新手上路', 1, N'level1.gif', 0, 4)
GO
INSERT INTO [UserGrade] ([GradeName], [GradeNum], [GradePic], [MinPosts], [ClassID]) VALUES (N'中级会员', 2, N'level2.gif', 100, 4)
GO
INSERT INTO [UserGrade] ([GradeName], [GradeNum], [GradePic], [MinPosts], [ClassID]) VALUES (N'高级会员', 3, N'level3.gif', 500, 4)
GO
INSERT INTO [UserGrade] ([GradeName], [GradeNum], [GradePic], [MinPosts], [ClassID]) VALUES (N'管理员', 10, N'level10.gif', 0, 1)
GO
INSERT INTO [UserGrade] ([GradeName], [GradeNum], [GradePic], [MinPosts], [ClassID]) VALUES (N'超级版主', 9, N'level9.gif', 0, 2)
GO
INSERT INTO [UserGrade] ([GradeName], [GradeNum], [GradePic], [MinPosts], [ClassID]) VALUES (N'版主', 8, N'level8.gif', 0, 3)
GO

INSERT INTO [SysConfig] ([BBSName], [BBSLogo], [Copyright], [BBSUrl], [IsOpen], [BadWords], [MainTemplateID], [MaxOnline]) VALUES (N'ObvoTor论坛', N'Images/logo.gif', N'Copyright &copy; 2004-2008 ObvoTor论坛', N'', 1, N'', 1, 0)
GO

INSERT INTO [SiteInfo] ([InfoName], [InfoValue], [Remark]) VALUES (N'site_regclose', N'1', N'1 = 开放注册, 0 = 关闭注册')
GO
INSERT INTO [SiteInfo] ([InfoName], [InfoValue], [Remark]) VALUES (N'site_LoginScore', N'2', N'每次登录增加的魅力值')
GO
INSERT INTO [SiteInfo] ([InfoName], [InfoValue], [Remark]) VALUES (N'Webname', N'ObvoTor论坛', N'网站名称')
GO

INSERT INTO [Template] ([TemplateName], [Main], [Index], [BBSCount], [Login], [Register], [BBSList], [Post], [Search], [Result], [TopicSet], [UserInfo], [UserModify], [GetPass], [Config], [FAQ], [Message], [FavList], [UserList], [BBSDisp]) VALUES (N'默认模板', N'', N'', N'', N'', N'', N'', N'', N'', N'', N'', N'', N'', N'', N'', N'', N'', N'', N'', N'')
GO

INSERT INTO [Board] ([BoardName], [ParentID], [BoardType], [ClassID], [Introduce], [BoardImg], [Manager], [BoardSetting], [OrderID]) VALUES (N'综合讨论区', 0, 0, 5, N'论坛综合分类', N'', N'', N'0,0,100,50000', 1)
GO
INSERT INTO [Board] ([BoardName], [ParentID], [BoardType], [ClassID], [Introduce], [BoardImg], [Manager], [BoardSetting], [OrderID]) VALUES (N'灌水乐园', 1, 0, 5, N'欢迎在这里自由讨论', N'', N'admin', N'0,0,100,50000', 1)
GO

INSERT INTO [UserData] ([UserName], [Password], [Question], [Answer], [ClassID], [GradeID], [Sex], [Email], [Remark], [UserStatus], [user_type]) VALUES (N'admin', N'7fef6171469e80d32c0559f88b377245', N'', N'', 1, 4, N'男', N'admin@localhost', N'论坛管理员', 0, 0)
GO
INSERT INTO [UserData] ([UserName], [Password], [Question], [Answer], [ClassID], [GradeID], [Sex], [Email], [Remark], [UserStatus], [user_type]) VALUES (N'test', N'e2e31a427d2e8c4851b53f7eeb9fff95', N'', N'', 4, 1, N'男', N'test@localhost', N'', 0, 0)
GO

INSERT INTO [Admin] ([AdminName], [Password], [Authority]) VALUES (N'admin', N'7fef6171469e80d32c0559f88b377245', N'1,2,3,5,7,8,9,10,12,14,15,16,17')
GO

INSERT INTO [Link] ([ID], [LinkName], [LinkURL], [Logo], [Introduce]) VALUES (1, N'ObvoTor论坛', N'Index.aspx', N'Images/logo.gif', N'本站')
GO

-- END OF SCHEMA
