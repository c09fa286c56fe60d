-- The file management server's database: the tables and columns that its SQL uses.
CREATE TABLE m_user (
    user_no int NOT NULL PRIMARY KEY,
    login_name national character varying(50) NOT NULL,
    login_password varchar(100) NOT NULL,
    u_check int NOT NULL
);

CREATE TABLE m_group (
    group_no varchar(3) NOT NULL PRIMARY KEY,
    group_name national character varying(50) NOT NULL
);

CREATE TABLE tbl_group (
    user_no int NOT NULL,
    group_no varchar(3) NOT NULL
);

CREATE TABLE m_folder_info (
    folder_no int NOT NULL PRIMARY KEY,
    p_folder_no int NOT NULL,
    folder_name national character varying(100) NOT NULL,
    group_no varchar(3) NOT NULL,
    del_flag int NOT NULL
);

CREATE TABLE m_file_info (
    file_no int NOT NULL,
    file_ver int NOT NULL,
    folder_no int NOT NULL,
    file_view national character varying(255) NOT NULL,
    file_save varchar(36) NOT NULL,
    file_org national character varying(255) NOT NULL,
    del_flag int NOT NULL,
    sakusei varchar(19) NOT NULL,
    size bigint NOT NULL,
    PRIMARY KEY (file_no, file_ver)
);
