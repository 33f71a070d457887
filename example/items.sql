-- Sample items put into a new main database by the example; a till keeps its own rows in sc0.
insert into sc0(no1, spno, bz, mc, longmc, dw, lsj, jhj, psj, ifxs) values
  ('0001', '00000001', '6900000000001', 'Cola', 'Cola 330ml', 'can', 3.5, 2, 2.5, 'Y'),
  ('0001', '00000002', '6900000000002', 'Chips', 'Chips 100g', 'bag', 6, 4, 5, 'Y');
