ALTER TABLE Customer ADD COLUMN Phone TEXT;
UPDATE DatabaseVersion SET Version = '1.1';
