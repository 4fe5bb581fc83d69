-- The example's small domain 示例: thirteen concepts (苹果 twice: the fruit and the brand), a
-- compound meaning (红 苹果) and one tree with roots, children and members.
insert into concept (domain, code, word) values
    ('示例', 'k01', '食品'), ('示例', 'k02', '水果'), ('示例', 'k03', '苹果'), ('示例', 'k04', '苹果'),
    ('示例', 'k05', '香蕉'), ('示例', 'k06', '饮料'), ('示例', 'k07', '果汁'), ('示例', 'k08', '手机'),
    ('示例', 'k09', '电子产品'), ('示例', 'k10', '红'), ('示例', 'k11', '新鲜'), ('示例', 'k12', '茶'),
    ('示例', 'k13', '新鲜水果');
insert into meaning (domain, name, swtype, seq, parttype, partname) values
    ('示例', '(红[k10]+苹果[k03])', 1, 0, 0, 'k10'), ('示例', '(红[k10]+苹果[k03])', 1, 1, 0, 'k03');
insert into KnowTree values ('示例树', '示例', 1, '', 'example', '2026-01-01 00:00:00', '2026-01-01 00:00:00', '');
-- relation: 0 a child, 1 a member or a root; swtype: 0 a concept, 1 a MeanBind
insert into KnowledgeNode (domain, serial, subjectword, subjectkey, swtype, parentno, relation, synonym) values
    ('示例', '00', '食品', 'k01', 0, '', 1, ''),
    ('示例', '000000', '水果', 'k02', 0, '00', 0, ''),
    ('示例', '0000000000', '苹果', 'k03', 0, '000000', 0, ''),
    ('示例', '00000000000000', '红苹果', '(红[k10]+苹果[k03])', 1, '0000000000', 0, ''),
    ('示例', '0000000001', '香蕉', 'k05', 0, '000000', 0, ''),
    ('示例', '000000FF00', '新鲜水果', 'k13', 0, '000000', 1, ''),
    ('示例', '000001', '饮料', 'k06', 0, '00', 0, ''),
    ('示例', '0000010000', '果汁', 'k07', 0, '000001', 0, ''),
    ('示例', '000001FF00', '茶', 'k12', 0, '000001', 1, ''),
    ('示例', '01', '电子产品', 'k09', 0, '', 1, ''),
    ('示例', '010000', '手机', 'k08', 0, '01', 0, ''),
    ('示例', '01FF00', '苹果', 'k04', 0, '01', 1, '');
