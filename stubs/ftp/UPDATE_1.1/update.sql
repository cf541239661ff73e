UPDATE facility SET currentVersion = '1.1';
