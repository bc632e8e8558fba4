CREATE TABLE NextNumberTable (NextNumberKey TEXT, NextNumberValue INTEGER, NextNumberTimestamp TEXT)
