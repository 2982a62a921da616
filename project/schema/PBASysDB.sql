-- Schema and seed data of the application database (connection 精英商务助理数据库, file PBASysDB.mdb).
-- Every table carries the host's system columns _Identify (key) and _SortKey (order).
CREATE TABLE [表列宽设置] ([_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL, [表名称] TEXT, [列名] TEXT, [列标题] TEXT, [显隐] BOOLEAN, [宽度] INTEGER, [节点索引] INTEGER);
CREATE TABLE [缺省表列宽设置] ([_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL, [表名称] TEXT, [列名] TEXT, [列标题] TEXT, [显隐] BOOLEAN, [宽度] INTEGER);
CREATE TABLE [通讯录] ([_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL, [节点编号] INTEGER, [父节点编号] INTEGER, [节点名称] TEXT, [节点类型] TEXT, [节点索引] INTEGER, [节点名称拼音] TEXT,
  [性别] TEXT, [民族] TEXT, [阳历生日] DATETIME, [农历生日] DATETIME, [闰月] BOOLEAN, [手机] TEXT, [电话] TEXT, [邮件] TEXT, [QQ号码] TEXT,
  [家庭地址省] TEXT, [家庭地址市] TEXT, [家庭地址] TEXT, [家庭地址邮政编码] TEXT, [单位名] TEXT, [公司地址省] TEXT, [公司地址市] TEXT, [公司地址] TEXT, [公司邮政编码] TEXT, [公司电话] TEXT,
  [备注] TEXT, [相关图片] TEXT, [全部字段内容] TEXT, [创建日期] DATETIME, [更新日期] DATETIME);
CREATE TABLE [备忘录] ([_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL, [节点编号] INTEGER, [父节点编号] INTEGER, [节点名称] TEXT, [节点类型] TEXT, [节点索引] INTEGER, [节点名称拼音] TEXT,
  [备忘录内容] BLOB, [备忘录文本内容] TEXT, [全部字段内容] TEXT, [创建日期] DATETIME, [更新日期] DATETIME);
CREATE TABLE [公司信息] ([_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL, [单位名] TEXT, [公司地址省] TEXT, [公司地址市] TEXT, [公司地址] TEXT, [公司邮政编码] TEXT, [公司电话] TEXT, [创建日期] DATETIME, [更新日期] DATETIME);
CREATE TABLE [家庭成员] ([_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL, [家庭成员] TEXT, [性别] TEXT, [生日] DATETIME, [备注] TEXT, [创建时间] DATETIME, [更新时间] DATETIME);
CREATE TABLE [货币类型] ([_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL, [货币名称] TEXT, [货币代码] TEXT, [汇率] DOUBLE, [创建时间] DATETIME, [更新时间] DATETIME);
CREATE TABLE [账户名称] ([_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL, [账户名称] TEXT, [基本账户] TEXT, [账户币种] TEXT, [初始金额] DECIMAL, [当前金额] DECIMAL, [备注] TEXT, [创建时间] DATETIME, [更新时间] DATETIME);
CREATE TABLE [流水账] ([_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL, [发生日期] DATETIME, [账户名称] TEXT, [收支基本类型] TEXT, [收入支出类型] TEXT, [流水账类型] INTEGER, [收入] DECIMAL, [支出] DECIMAL, [备注] TEXT, [记账时间] DATETIME, [更新时间] DATETIME);
CREATE TABLE [收支汇总表] ([_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL, [发生日期] DATETIME, [收支基本类型] TEXT, [收入支出类型] TEXT, [金额] DECIMAL, [生成时间] DATETIME);
CREATE TABLE [收入支出类型] ([_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL, [收入支出类型] TEXT, [基本收支类型] TEXT, [备注] TEXT);
CREATE TABLE [往来关系] ([_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL, [关系名] TEXT, [关系] TEXT, [手机] TEXT, [电话] TEXT, [传真] TEXT, [邮件] TEXT, [地址] TEXT, [创建时间] DATETIME, [更新时间] DATETIME);
INSERT INTO [通讯录] ([_SortKey], [节点编号], [父节点编号], [节点名称], [节点类型], [节点索引]) VALUES (1, 1, 0, '通讯录', '0', 0);
INSERT INTO [备忘录] ([_SortKey], [节点编号], [父节点编号], [节点名称], [节点类型], [节点索引]) VALUES (0, 0, -1, '我的备忘录', '0', 0), (1, 1, 0, '所有备忘录', '0', 0);
INSERT INTO [表列宽设置] ([_SortKey], [表名称], [列名], [列标题], [显隐], [宽度]) VALUES
  (1, '通讯录', '节点名称', '姓名', 1, 100), (2, '通讯录', '手机', '手机', 1, 100), (3, '通讯录', '单位名', '单位', 1, 160), (4, '通讯录', '备注', '备注', 1, 200),
  (5, '家庭成员', '家庭成员', '家庭成员', 1, 100), (6, '家庭成员', '性别', '性别', 1, 60), (7, '家庭成员', '生日', '生日', 1, 100), (8, '家庭成员', '备注', '备注', 1, 200),
  (9, '账户名称', '账户名称', '账户名称', 1, 120), (10, '账户名称', '账户币种', '币种', 1, 80), (11, '账户名称', '当前金额', '当前金额', 1, 100), (12, '账户名称', '备注', '备注', 1, 160),
  (13, '货币类型', '货币名称', '货币名称', 1, 100), (14, '货币类型', '货币代码', '货币代码', 1, 80), (15, '货币类型', '汇率', '汇率', 1, 80),
  (16, '往来关系', '关系名', '关系名', 1, 100), (17, '往来关系', '关系', '关系', 1, 80), (18, '往来关系', '手机', '手机', 1, 100), (19, '往来关系', '地址', '地址', 1, 200),
  (20, '备忘录', '节点名称', '标题', 1, 160), (21, '备忘录', '备忘录文本内容', '内容', 1, 300), (22, '备忘录', '更新日期', '更新日期', 1, 140);
INSERT INTO [公司信息] ([_SortKey], [单位名], [公司地址省], [公司地址市], [公司地址], [公司邮政编码], [公司电话]) VALUES
  (1, '星河科技有限公司', '广东省', '深圳市', '科技园一路1号', '518000', '0755-12345678'), (2, '江南贸易有限公司', '江苏省', '苏州市', '人民路8号', '215000', '0512-87654321');
INSERT INTO [表列宽设置] ([_SortKey], [表名称], [列名], [列标题], [显隐], [宽度]) VALUES (10.5, '账户名称', '初始金额', '初始金额', 1, 100);
INSERT INTO [表列宽设置] ([_SortKey], [表名称], [列名], [列标题], [显隐], [宽度]) VALUES (23, '收入支出类型', '收入支出类型', '收入支出类型', 1, 120), (24, '收入支出类型', '基本收支类型', '基本收支类型', 1, 100), (25, '收入支出类型', '备注', '备注', 1, 200);
