-- The thesaurus and the concept network of a domain, as the SQL Server stand-in (stubs/SqlServer,
-- SQLite underneath) runs it. The given SQL names one table three ways: KnowledgeNode (insert),
-- knownode (read, with the tree's name) and subjectlist (update and delete).
create table KnowTree (
    treename nvarchar(50) not null primary key,
    domain nvarchar(50) not null,
    coretree bit not null,
    treescript nvarchar(400) not null,
    creator nvarchar(50) not null,
    createtime datetime not null,
    updatetime datetime not null,
    comment nvarchar(400) not null);
create table KnowledgeNode (
    domain nvarchar(50) not null,
    serial nvarchar(100) not null,
    subjectword nvarchar(50) not null,
    subjectkey nvarchar(400) not null,
    swtype smallint not null,
    parentno nvarchar(100) not null,
    relation bit not null,
    synonym nvarchar(400) not null,
    primary key (domain, serial));
create view knownode as
    select n.domain, n.serial, n.subjectword, n.subjectkey, n.swtype, n.parentno, n.relation, n.synonym, t.treename
    from KnowledgeNode n join KnowTree t on t.domain = n.domain;
create view subjectlist as select * from KnowledgeNode;
create trigger subjectlist_update instead of update on subjectlist begin
    update KnowledgeNode set subjectword = new.subjectword, subjectkey = new.subjectkey, swtype = new.swtype,
        parentno = new.parentno, relation = new.relation, synonym = new.synonym
    where domain = old.domain and serial = old.serial;
end;
create trigger subjectlist_delete instead of delete on subjectlist begin
    delete from KnowledgeNode where domain = old.domain and serial = old.serial;
end;
-- A concept: a sense of a word, by its code.
create table concept (
    domain nvarchar(50) not null,
    code nvarchar(50) not null,
    word nvarchar(50) not null,
    primary key (domain, code));
-- A compound meaning, one row a part, under its coded form. parttype is the part's swtype, or -1
-- for a plain value and -2 for no part; partname is a concept's code, a compound's name or the value.
create table meaning (
    domain nvarchar(50) not null,
    name nvarchar(400) not null,
    swtype smallint not null,
    seq int not null,
    parttype smallint not null,
    partname nvarchar(400) not null,
    primary key (domain, name, seq));
