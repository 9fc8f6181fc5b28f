-- The shop's database, the application's user (src/Web.config) and the tables the services use.
CREATE DATABASE IF NOT EXISTS shop;
CREATE USER IF NOT EXISTS 'shop'@'localhost' IDENTIFIED BY 'shop-app-password';
CREATE USER IF NOT EXISTS 'shop'@'127.0.0.1' IDENTIFIED BY 'shop-app-password';
GRANT ALL ON shop.* TO 'shop'@'localhost';
GRANT ALL ON shop.* TO 'shop'@'127.0.0.1';
USE shop;

CREATE TABLE IF NOT EXISTS web_phone_api_users (
  GUID VARCHAR(64) PRIMARY KEY, isActive BOOLEAN NOT NULL DEFAULT 0, firstname VARCHAR(100), lastname VARCHAR(100),
  email VARCHAR(200), username VARCHAR(100), password VARCHAR(100), settings TEXT, INDEX (username));

CREATE TABLE IF NOT EXISTS web_phone_api_users_buddies (
  GUID VARCHAR(64) PRIMARY KEY, UserGUID VARCHAR(64) NOT NULL, Enabled BOOLEAN NOT NULL DEFAULT 1,
  UniqueIDOfAccount VARCHAR(100), BuddyIdentifier VARCHAR(200), Description VARCHAR(200),
  PresenceType INT NOT NULL DEFAULT 0, BLFRegisterTimer INT NOT NULL DEFAULT 0, PresenceRegisterTimer INT NOT NULL DEFAULT 0, INDEX (UserGUID));

CREATE TABLE IF NOT EXISTS shop_licenses (
  LicenseKey VARCHAR(64) PRIMARY KEY, ShopCustomerGUID VARCHAR(64), ShopInvoiceGUID VARCHAR(64), ArticleGUID VARCHAR(64),
  CustomerNumber VARCHAR(32), InvoiceNumber VARCHAR(32), isActive BOOLEAN NOT NULL DEFAULT 0, ArticleGroup VARCHAR(64),
  SchemeGUID VARCHAR(64), LicenseDate VARCHAR(32), ValidUntil VARCHAR(32), Quantity INT NOT NULL DEFAULT 0,
  Firstname VARCHAR(100), Lastname VARCHAR(100), Company VARCHAR(200), INDEX (ShopCustomerGUID));

CREATE TABLE IF NOT EXISTS shop_licenses_phoneids (
  GUID VARCHAR(64) PRIMARY KEY, LicenseKey VARCHAR(64) NOT NULL, PhoneID VARCHAR(100), INDEX (LicenseKey));
