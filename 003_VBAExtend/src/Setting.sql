CREATE TABLE Setting (Section TEXT, Key TEXT, Value TEXT);
