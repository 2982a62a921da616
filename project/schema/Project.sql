-- Schema and seed data of the project's own tables (the default connection).
CREATE TABLE [行政区域] ([_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL, [省] TEXT, [省拼音首字母] TEXT, [县市] TEXT, [市拼音首字母] TEXT, [邮编] TEXT);
CREATE TABLE [民族表] ([_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL, [民族名称] TEXT, [序号] INTEGER);
CREATE TABLE [词典] ([_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL, [类别] TEXT, [名称] TEXT);
CREATE TABLE [数据库信息表] ([_Identify] INTEGER PRIMARY KEY AUTOINCREMENT, [_SortKey] REAL, [数据源名称] TEXT, [数据源类型] INTEGER, [数据库名] TEXT, [数据库用户名] TEXT, [数据库密码] TEXT,
  [数据库版本] TEXT, [数据库备份目录] TEXT, [用户名] TEXT, [用户密码] TEXT, [创建日期] DATETIME, [修改日期] DATETIME, [最后访问日期] DATETIME);
INSERT INTO [行政区域] ([_SortKey], [省], [省拼音首字母], [县市], [市拼音首字母], [邮编]) VALUES
  (1, '北京市', 'BJS', '北京市', 'BJS', '100000'), (2, '上海市', 'SHS', '上海市', 'SHS', '200000'),
  (3, '广东省', 'GDS', '广州市', 'GZS', '510000'), (4, '广东省', 'GDS', '深圳市', 'SZS', '518000'),
  (5, '江苏省', 'JSS', '南京市', 'NJS', '210000'), (6, '江苏省', 'JSS', '苏州市', 'SZS', '215000'),
  (7, '浙江省', 'ZJS', '杭州市', 'HZS', '310000'), (8, '四川省', 'SCS', '成都市', 'CDS', '610000');
INSERT INTO [民族表] ([_SortKey], [民族名称], [序号]) VALUES (1, '汉族', 1), (2, '蒙古族', 2), (3, '回族', 3), (4, '藏族', 4), (5, '维吾尔族', 5), (6, '苗族', 6), (7, '彝族', 7), (8, '壮族', 8), (9, '满族', 9), (10, '朝鲜族', 10);
INSERT INTO [词典] ([_SortKey], [类别], [名称]) VALUES (1, '基本账户', '现金'), (2, '基本账户', '银行卡'), (3, '基本账户', '信用卡'), (4, '关系', '朋友'), (5, '关系', '同事'), (6, '关系', '客户');
INSERT INTO [数据库信息表] ([_SortKey], [数据源名称], [数据源类型], [数据库名], [数据库版本]) VALUES (1, '精英商务助理数据库', 1, 'PBASysDB.mdb', '1.10');
