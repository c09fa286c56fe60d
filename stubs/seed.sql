-- Seed for the stand-in database: an admin (group 'ZZZ'), an ordinary user in the one group 001.
-- The passwords are EC_password under the system key, handed in by start.sh as :admin_pw and :user_pw.
INSERT INTO m_group (group_no, group_name) VALUES ('001', '営業部');
INSERT INTO m_user (user_no, login_name, login_password, u_check) VALUES (1, 'admin', :'admin_pw', 0);
INSERT INTO m_user (user_no, login_name, login_password, u_check) VALUES (2, 'user1', :'user_pw', 0);
INSERT INTO tbl_group (user_no, group_no) VALUES (1, 'ZZZ');
INSERT INTO tbl_group (user_no, group_no) VALUES (2, '001');
